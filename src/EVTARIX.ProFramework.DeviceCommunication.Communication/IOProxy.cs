/*
 * Routes the host application's device I/O through one static gateway that owns a single lazily
 * built Manager connection and a shared xUSBProtocol instance. Configuration properties store a
 * setting and drop the current Manager, so the next call to InitManager (often reached through the
 * Connected property) rebuilds the connection with the new values. Init rebuilds the connection
 * and, for the I2C driver, loads firmware and sets up the GPIO port before setting InitComplete.
 * Register, GPIO, generic I2C, SPI, ADC and EasyScale requests are serialized on lockThis and
 * passed to xUSBProtocol, with raw status codes cast into USBStatus. Most failures are reported to
 * the user through modal message boxes rather than exceptions.
 */
using System;
using System.Collections.Generic;
using System.Management;
using System.Windows.Forms;

using EVTARIX.ProFramework.DeviceCommunication.Common;
using EVTARIX.ProFramework.DeviceCommunication.Communication.Properties;


namespace EVTARIX.ProFramework.DeviceCommunication.Communication
{
    /// <summary>
    /// Proxies IO requests from EVTARIX.DeviceControl application to EVTARIX.DeviceCommunication.* dlls
    /// </summary>
    public class IOProxy
    {
        #region Enums

        /// <summary>
        /// Chooses the connection InitManager builds (GPIODriver with the I2C frame template, or
        /// SerialPortDriver with the COM settings) and whether Init also loads firmware and sets up
        /// GPIO, which it does only for I2C.
        /// </summary>
        public enum DriverType 
        { 
            I2C,
            COM
        };

        /// <summary>
        /// InitManager passes the member name itself, such as "COM3", as the serial port name, so
        /// these names must match the system's port names.
        /// </summary>
        public enum COMPortID
        {
            COM1,
            COM2,
            COM3,
            COM4
        };

        /// <summary>
        /// UpdateFirmware turns a member name into the version string it confirms, e.g. v17_1_0
        /// becomes "v17.1.0" and then "17.1.0". The two v17 members also select the xUSBProtocol
        /// GPIO-line calls in ReadGPIORegister and InitGPIORegister, while any other member uses
        /// the 0x21 port path.
        /// </summary>
        public enum FirwareVersions 
        { 
            /// <summary>
            /// EVM specific firmware
            /// </summary>
            v17_1_0, 
            /// <summary>
            /// EVM specific firmware
            /// </summary>
            v17_1_1,
            /// <summary>
            /// generic FW version
            /// </summary>
            v49_2_2 
        };

        /// <summary>
        /// Selects the branch taken in ExecuteUSBCommand, which also fixes how the parm1, parm2,
        /// parm3 and data fields of a USBCommand are read and written back.
        /// </summary>
        public enum USBCommands
        {
            WriteReg,
            ReadReg,
            WriteGPIO,
            ReadGPIO,
            GenericWrite,
            GenericRead,
            GeneralAccess,
            EasyScaleWrite,
            SPIWrite,
            SPIRead,
            ADS7870Convert
        };

        /// <summary>
        /// ExecuteUSBCommand casts the numeric codes from xUSBProtocol straight into this enum, so
        /// each member's numeric value, not its position, must match the protocol layer.
        /// </summary>
        public enum USBStatus
        {
            Success,
            General_Failure,
            Invalid_Address,
            Invalid_Length,
            Invalid_Response,
            Driver_Error,
            Device_Not_Found,
            Unsupported_Feature,
            I2C_Write_Bus_Busy,
            I2C_Write_Invalid_Buffer_Size,
            I2C_Write_Read_Acknowledge_Timeout,
            I2C_Write_Read_Turn_Around_Timeout,
            I2C_Write_No_Acknowledge,
            I2C_Write_Ack_Timeout,
            I2C_Write_Stop_Timeout,
            I2C_Write_Restart_Timeout,
            I2C_Write_Restart_Not_Asserted,
            I2C_Write_Start_Timeout,
            I2C_Write_Start_Not_Asserted,
            I2C_Write_Bit_0_Timeout,
            I2C_Write_Bit_1_Timeout,
            I2C_Write_Bit_2_Timeout,
            I2C_Write_Bit_3_Timeout,
            I2C_Write_Bit_4_Timeout,
            I2C_Write_Bit_5_Timeout,
            I2C_Write_Bit_6_Timeout,
            I2C_Write_Bit_7_Timeout,
            I2C_Read_Bus_Busy,
            I2C_Read_Invalid_Buffer_Size,
            I2C_Read_Read_Acknowledge_Timeout,
            I2C_Read_Read_Turn_Around_Timeout,
            I2C_Read_No_Acknowledge,
            I2C_Read_Ack_Timeout,
            I2C_Read_Stop_Timeout,
            I2C_Read_Restart_Timeout,
            I2C_Read_Restart_Not_Asserted,
            I2C_Read_Start_Timeout,
            I2C_Read_Start_Not_Asserted,
            I2C_Read_Bit_0_Timeout,
            I2C_Read_Bit_1_Timeout,
            I2C_Read_Bit_2_Timeout,
            I2C_Read_Bit_3_Timeout,
            I2C_Read_Bit_4_Timeout,
            I2C_Read_Bit_5_Timeout,
            I2C_Read_Bit_6_Timeout,
            I2C_Read_Bit_7_Timeout,
            /// <summary>
            /// Members without an explicit value run from 0 (Success) to 45
            /// (I2C_Read_Bit_7_Timeout), so the explicit values fill 46 to 49 without gaps, even
            /// though they are listed out of numeric order.
            /// </summary>
            I2C_Nack_During_Write = 47,
            State_Timed_Out = 46,
            ADS7870_Conversion_No_Start = 48,
            ADS7870_Conversion_Stalled = 49
        };

        #endregion

        #region Statics

        /// <summary>
        /// Stays null until InitManager builds it, and each configuration setter and Init set it
        /// back to null, so it always reflects the settings in force when it was last built.
        /// </summary>
        private static Manager _manager = null;
        /// <summary>
        /// Guards the Manager and every xUSBProtocol transfer. Monitor locks are reentrant, so
        /// methods that already hold it (for example ReadGPIORegister calling ReadGPIO) can take it
        /// again on the same thread.
        /// </summary>
        private static object lockThis = new object();

        /// <summary>
        /// Written only by _manager_ErrorReceived, after the user dismisses the error box. Nothing
        /// here clears it, so it keeps the last message received.
        /// </summary>
        private static string lastError;
        private static bool initComplete = false;

        /// <summary>
        /// Held as a uint but cast to byte for every I2C call, so only its low eight bits reach the
        /// bus: 0x148 is sent as 0x48.
        /// </summary>
        private static uint deviceAddress = 0x00;
        private static DriverType deviceDriver = DriverType.I2C;
        /// <summary>
        /// Passed to the serial driver as a decimal string under the PortBoundRate key, and used
        /// only when the COM driver is selected.
        /// </summary>
        private static uint comBaudRate = 57600;
        private static uint comDataBits = 8;
        private static COMPortID comPort = COMPortID.COM1;
        /// <summary>
        /// Default firmware loaded by the parameterless UpdateFirmware, and therefore by Init, when
        /// no other version has been set.
        /// </summary>
        private static FirwareVersions i2cFirmwareVersion = FirwareVersions.v49_2_2;

        /// <summary>
        /// Receives the status of each call to the one-argument ExecuteUSBCommand, so it is
        /// overwritten by every WriteGPIO and ReadGPIO.
        /// </summary>
        private static USBStatus st = USBStatus.Success;

        #endregion

        #region USB Command stuff...

        //***********************************************************************************
        public class USBCommand
        {
            /// <summary>
            /// Chooses the branch in ExecuteUSBCommand. The parm and data fields below act as both
            /// inputs and outputs, depending on that branch.
            /// </summary>
            public USBCommands cmd;
            /// <summary>
            /// For WriteReg, parm1 is the register and parm2 the value. ReadReg and ReadGPIO write
            /// their result back into parm2. For WriteGPIO and ReadGPIO, parm1 is the bit mask.
            /// Each value is truncated to a byte where the protocol expects one.
            /// </summary>
            public int parm1;
            public int parm2;
            public int parm3;

            /// <summary>
            /// The buffer passed by ref to the generic, general-access, SPI and ADC calls, so the
            /// protocol layer may fill it or replace it with a new array.
            /// </summary>
            public byte[] data;

            /// <summary>
            /// Leaves data null, which suits only commands that use the parm fields: GenericWrite,
            /// GeneralAccess, EasyScaleWrite and the SPI and ADC commands all index or pass data.
            /// </summary>
            public USBCommand(USBCommands c)
            {
                cmd = c;
            }

            /// <summary>
            /// Allocates a zero-filled data buffer of len bytes. A negative len throws an
            /// OverflowException.
            /// </summary>
            public USBCommand(USBCommands c, int len)
            {
                cmd = c;
                data = new byte[len];
            }
        }
        //***********************************************************************************

        // this is some stuff for "general" i2c access of USBMux and 0x20 IO stuff....
        public static double EasyScaleBitPeriod = 50.0e-6;
        /// <summary>
        /// Along with EasyScaleBitPeriod, these times in seconds are read only when an
        /// EasyScaleWrite command runs. GetEasyScaleTimeCount turns them into counts, e.g. 75 µs
        /// gives a count of 25. Because they are public and static, a change affects every later
        /// EasyScale write.
        /// </summary>
        public static double EasyScaleTimeOutPeriod = 75.0e-6;
        public static double EasyScaleStartStopPeriod = 10.0e-6;

        /// <summary>
        /// One protocol instance shared by all callers. The calls on it are made while holding
        /// lockThis, except the firmware reload in UpdateFirmware.
        /// </summary>
        static xUSBProtocol xUSBProtocol = new xUSBProtocol();

        #endregion

        #region Properties

        /// <summary>
        /// Set to false at the start of Init and to true only after every Init step succeeds, so a
        /// failed Init leaves it false.
        /// </summary>
        public static bool InitComplete
        {
            get { return IOProxy.initComplete; }
            set { IOProxy.initComplete = value; }
        }

        public static string LastError
        {
            get { return IOProxy.lastError; }
            set { IOProxy.lastError = value; }
        }

        /// <summary>
        /// Reading this property is not free: it may create the Manager and open the connection
        /// through InitManager, and a failure there shows a message box before false is returned.
        /// </summary>
        public static bool Connected
        {
            get
            {
                InitManager();
                // A Manager that exists but whose connection is not open still counts as
                // disconnected.
                if (IOProxy._manager == null || !IOProxy._manager.IsConnectionOpen)
                    return false;

                return true;
            }
        }

        /// <summary>
        /// Unlike the other settings, this setter does not drop the Manager, so a new port takes
        /// effect only when the Manager is next rebuilt, for example by Init or by another
        /// setting's setter.
        /// </summary>
        public static IOProxy.COMPortID COMPort
        {
            get { return IOProxy.comPort; }
            set { IOProxy.comPort = value; }
        }

        /// <summary>
        /// Changing the version does not load firmware. Only UpdateFirmware, directly or through
        /// Init, sends the selected image.
        /// </summary>
        public static IOProxy.FirwareVersions FirmwareVersion
        {
            get { return IOProxy.i2cFirmwareVersion; }
            set
            {
                lock (IOProxy.lockThis)
                {
                    IOProxy.i2cFirmwareVersion = value;
                    // The old manager is disposed, which closes its connection, and dropping it makes
                    // the next InitManager rebuild the connection with the new setting. Every
                    // configuration setter follows this same pattern.
                    if (IOProxy._manager != null) IOProxy._manager.Dispose();
                    IOProxy._manager = null;
                    // Wakes one thread, if any, waiting on lockThis through Monitor.Wait. Every
                    // setter and ExecuteIO pulse before releasing the lock.
                    System.Threading.Monitor.Pulse(lockThis);
                }
            }
        }

        /// <summary>
        /// Takes effect for the COM driver only, when InitManager next builds the serial settings.
        /// </summary>
        public static UInt32 COMBaudRate
        {
            get { return IOProxy.comBaudRate; }
            set
            {
                lock (IOProxy.lockThis)
                {
                    IOProxy.comBaudRate = value;
                    if (IOProxy._manager != null) IOProxy._manager.Dispose();
                    IOProxy._manager = null;
                    System.Threading.Monitor.Pulse(lockThis);
                }
            }
        }

        /// <summary>
        /// read back the settings of the GPIO register on 0x21 port
        /// </summary>
        /// <returns>null if operation was not successful, otherwise current setting of the GPIO register</returns>
        public static byte? ReadGPIORegister()
        {
            // The starting value 0xff is the buffer passed by ref to ReadGPIOlines on the v17
            // path, and is overwritten by ReadGPIO on the other path.
            byte gpioBits = 0xff;
            // GPIO is reachable only through the I2C driver, so the COM driver always yields null.
            if (DeviceDriver != DriverType.I2C)
                return null;

            if (!Connected)
                return null;

            lock (IOProxy.lockThis)
            {
                // The two v17 firmware versions read the lines through xUSBProtocol directly, and
                // return null when its status is not success.
                if (FirmwareVersion == FirwareVersions.v17_1_0 || FirmwareVersion == FirwareVersions.v17_1_1)
                {
                    if (xUSBProtocol.ReadGPIOlines(ref gpioBits) != xUSBProtocol.Status.success)
                    {
                        return null;
                    }
                }
                else
                {
                    // ReadGPIO does not report its status, so this path always returns a byte and
                    // never null. Mask 0xff keeps all eight bits.
                    gpioBits = ReadGPIO(0xff);
                }
            }

            return gpioBits;
        }


        /// <summary>
        /// Passed to the serial driver as a decimal string under the PortDataBits key when the COM
        /// driver is next set up.
        /// </summary>
        public static uint COMDataBits
        {
            get { return IOProxy.comDataBits; }
            set
            {
                lock (IOProxy.lockThis)
                {
                    IOProxy.comDataBits = value;
                    if (IOProxy._manager != null) IOProxy._manager.Dispose();
                    IOProxy._manager = null;
                    System.Threading.Monitor.Pulse(lockThis);
                }
            }
        }

        public static String PrintDeviceAddress()
        {
            return PrintDeviceAddress(false);
        }

        /// <summary>
        /// Both forms use the invariant culture. DeviceAddress 0x48 prints as "0x48" by default and
        /// as "72" when printDescimal is true.
        /// </summary>
        public static String PrintDeviceAddress(bool printDescimal)
        {
            String result = String.Empty;
            if (printDescimal)
            {
                result = DeviceAddress.ToString(System.Globalization.CultureInfo.InvariantCulture);
            }
            else { result = String.Format(System.Globalization.CultureInfo.InvariantCulture, "0x{0:X}", DeviceAddress); }
            return result;

        }


        /// <summary>
        /// The value is used whole as the DeviceAddress serial setting but truncated to a byte as
        /// the I2C device address.
        /// </summary>
        public static UInt32 DeviceAddress
        {
            get { return IOProxy.deviceAddress; }
            set
            {
                lock (IOProxy.lockThis)
                {
                    IOProxy.deviceAddress = value;
                    if (IOProxy._manager != null) IOProxy._manager.Dispose();
                    IOProxy._manager = null;
                    System.Threading.Monitor.Pulse(lockThis);
                }
            }
        }

        /// <summary>
        /// Dropping the Manager matters most here, because the driver type decides which driver and
        /// frame template InitManager builds.
        /// </summary>
        public static DriverType DeviceDriver
        {
            get { return IOProxy.deviceDriver; }
            set
            {
                lock (IOProxy.lockThis)
                {
                    IOProxy.deviceDriver = value;
                    if (IOProxy._manager != null) IOProxy._manager.Dispose();
                    IOProxy._manager = null;
                    System.Threading.Monitor.Pulse(lockThis);
                }
            }
        }

        #endregion

        #region Initialization

        /// <summary>
        /// Each of the two setters disposes any Manager, and Init then builds a fresh one. The
        /// firmwareVersion argument is not used; the FirmwareVersion property decides which image
        /// is loaded.
        /// </summary>
        public static bool Init(DriverType driver, uint deviceAddress, string firmwareVersion)
        {
            IOProxy.DeviceAddress = deviceAddress;
            IOProxy.DeviceDriver = driver;
            return Init();
        }

        public static bool Init(DriverType driver, uint deviceAddress)
        {
            IOProxy.DeviceAddress = deviceAddress;
            IOProxy.DeviceDriver = driver;
            return Init();
        }

        /// <summary>
        /// Runs in a fixed order: mark the subsystem incomplete, drop the old Manager, open a new
        /// connection, then for I2C load firmware and set the GPIO port. It returns false at the
        /// first failing step, leaving InitComplete false.
        /// </summary>
        public static bool Init()
        {
            IOProxy.InitComplete = false;
            if (IOProxy._manager != null) IOProxy._manager.Dispose();
            IOProxy._manager = null;
            // InitManager has already shown a message box when it returns false.
            if (!InitManager()) { return false; }
            if (IOProxy.DeviceDriver == DriverType.I2C)
            {
                // Firmware must be loaded before InitGPIORegister, because that method picks its
                // GPIO path from the same FirmwareVersion setting.
                if (!UpdateFirmware()) { return false; }
                InitGPIORegister();
            }
            IOProxy.InitComplete = true;
            return true;

        }

        /// <summary>
        /// Initialize the I/O manager.  It handles opening the 
        /// connection to "the" USB device.
        /// </summary>
        /// <returns>True if Manager is initialized, false otherwise</returns>
        protected static bool InitManager()
        {
            // An existing Manager is reused as it is. Only a setter or Init, by setting the field
            // to null, forces a rebuild.
            if (_manager != null) { return true; }

            try
            {

                Dictionary<string, string> dic;
                // The field is assigned before any setup call that can throw, so it is already set
                // when the catch block runs.
                IOProxy._manager = new Manager();

                switch (IOProxy.DeviceDriver)
                {
                    case DriverType.I2C:

                        // Setup Frame extractor
                        IOProxy._manager.FrameExtractor = new FrameExtractor();
                        IOProxy._manager.FrameExtractor.FrameTemplateFileName = EVTARIX.ProFramework.DeviceCommunication.Communication.Properties.Settings.Default.I2CFrameTemplateFileName;
                        // The I2C frame length is fixed at 65 bytes, while the COM frame length
                        // comes from application settings.
                        IOProxy._manager.FrameExtractor.FrameLength = 65;

                        IOProxy._manager.Driver = new GPIODriver();
                        break;

                    case DriverType.COM:
                        IOProxy._manager.FrameExtractor = new FrameExtractor();
                        IOProxy._manager.FrameExtractor.FrameTemplateFileName = EVTARIX.ProFramework.DeviceCommunication.Communication.Properties.Settings.Default.COMFrameTemplateFileName;
                        // int.Parse throws on a setting that is not an integer, which lands in the
                        // catch below and makes InitManager return false.
                        IOProxy._manager.FrameExtractor.FrameLength = int.Parse(EVTARIX.ProFramework.DeviceCommunication.Communication.Properties.Settings.Default.COMFrameLength);

                        // Setup Driver settings
                        IOProxy._manager.Driver = new SerialPortDriver();
                        dic = new Dictionary<string, string>();
                        // Dictionary.Add throws on a duplicate key, so each key must appear only
                        // once. All values are culture-dependent ToString results; e.g.
                        // COMPortID.COM2 becomes "COM2" and a baud rate of 57600 becomes "57600".
                        dic.Add(SerialPortDriverSettingKeys.PortName, IOProxy.COMPort.ToString());
                        dic.Add(SerialPortDriverSettingKeys.PortBoundRate, IOProxy.COMBaudRate.ToString());
                        dic.Add(SerialPortDriverSettingKeys.PortDataBits, IOProxy.COMDataBits.ToString());
                        // This key is a literal rather than a SerialPortDriverSettingKeys
                        // constant, so the serial driver must look up exactly "DeviceAddress".
                        dic.Add("DeviceAddress", IOProxy.DeviceAddress.ToString());
                        IOProxy._manager.Driver.Settings = dic;

                        break;

                }

                // Setup the Manager
                IOProxy._manager.ErrorReceived += _manager_ErrorReceived;
                // The error handler is attached before Init and OpenConnection, so errors the
                // Manager raises while opening the connection already reach the handler.
                IOProxy._manager.Init();
                IOProxy._manager.OpenConnection();
            }
            catch (Exception ex)
            {
                // Any exception from building, initializing or opening the connection is shown in
                // a modal box and becomes a false return.
                string s = String.Format("Error initializing I/O subsytem\nError: {0}", ex.Message);
                MessageBox.Show(s, "I/O Subsystem Error");
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns silently when not connected, and does not report whether the GPIO writes
        /// succeeded.
        /// </summary>
        public static void InitGPIORegister()
        {
            if (!Connected) return;

            lock (IOProxy.lockThis)
            {
                // setting up the general GPIO port of TI_USB chip to be outputs, 
                // so that we could use it to control others - EasyScale TX, Secondary I2C_SDA and I2C_SCL
                if (IOProxy.FirmwareVersion == FirwareVersions.v17_1_0 || IOProxy.FirmwareVersion == FirwareVersions.v17_1_1)
                {
                    // One argument per GPIO line, all eight set to 1, for the v17 firmware
                    // versions.
                    xUSBProtocol.WriteGPIOlines(1, 1, 1, 1, 1, 1, 1, 1);  
                }
                else
                {
                    // initialize GPIO port of TI_USB chip on 0x21
                    //  all lines set to output drivers
                    WriteGPIO(0xff, 0xff);
                    // clear interrupt by reading this port
                    ReadGPIO(0xff); 
                }
            }
        }

        /// <summary>
        /// Runs for each ErrorReceived event. Because MessageBox.Show blocks until dismissed,
        /// LastError is updated only after the user closes the box.
        /// </summary>
        private static void _manager_ErrorReceived(object sender, DataEventArgs<CommunicationError> e)
        {
            MessageBox.Show(String.Format("I/O exception received: {0}", e.Value.ErrorMessage),
                            "I/O Error",
                            MessageBoxButtons.OK, MessageBoxIcon.Error);

            LastError = e.Value.ErrorMessage;
        }

        #endregion

        #region Manager access routines

        /// <summary>
        /// Get the firmware version in the device.
        /// </summary>
        /// <returns>empty string if it fails to get version otherwise it returns the version</returns>
        public static string GetFirmwareVersion()
        {
            // Returns an empty string rather than null both when not connected and when the reply
            // is not usable.
            string s = String.Empty;
            if (!Connected) { return s; }

            Command c = new Command();
            Dictionary<string, ParameterValue> dic = new Dictionary<string, ParameterValue>();

            c.Name = "RequestGPIOFirmwareVersion";
            c.ParameterDictionary = dic;

            // The "Ignore" parameter only fills the dictionary. ExecuteIO answers this command
            // name itself from xUSBProtocol.GetVersion.
            dic.Add("Ignore", new ParameterValue(0));

            Command resp = ExecuteIO(c);
            // Accepts only a "Version" entry of exactly four bytes. Only the first three are
            // formatted, so {17, 1, 0, x} yields "17.1.0".
            if ((resp != null) && resp.ParameterDictionary.ContainsKey("Version") &&
                (resp.ParameterDictionary["Version"].ByteArrayValue.Length == 0x04))
            {
                s = String.Format("{0}.{1}.{2}",
                    resp.ParameterDictionary["Version"].ByteArrayValue[0],
                    resp.ParameterDictionary["Version"].ByteArrayValue[1],
                    resp.ParameterDictionary["Version"].ByteArrayValue[2]);
            }
            return s;
        }

        /// <summary>
        /// Update the firmware based on the hex file specified 
        /// </summary>
        /// <param name="firmwareVersion">specify version</param>
        /// <returns>returns true if success, returns false if fail</returns>
        public static bool UpdateFirmware(IOProxy.FirwareVersions firmwareVersion)
        {           
            // Each named version sends its matching embedded image together with its dotted
            // version string. For v49_2_2 that string is "49.2.2".
            if (!Connected) { return false; }

            bool retVal = false;
            switch (firmwareVersion)
            {
                    
                case FirwareVersions.v17_1_0:
                    retVal=xUSBProtocol.ReInitializeWithConfirmation(Resources.v17_1_0, firmwareVersion.ToString().Replace('_', '.').Substring(1));
                    // ReInitialize runs whether or not the confirmed reload succeeded. The
                    // returned value reflects only ReInitializeWithConfirmation.
                    xUSBProtocol.ReInitialize();
                    break;

                case FirwareVersions.v17_1_1:
                    retVal = xUSBProtocol.ReInitializeWithConfirmation(Resources.v17_1_1, firmwareVersion.ToString().Replace('_', '.').Substring(1));
                    xUSBProtocol.ReInitialize();
                    break;

                case FirwareVersions.v49_2_2:
                    retVal = xUSBProtocol.ReInitializeWithConfirmation(Resources.v49_2_2, firmwareVersion.ToString().Replace('_', '.').Substring(1));
                    xUSBProtocol.ReInitialize();
                    break;

                // Reached only for a value outside the three named members, such as
                // (FirwareVersions)7 cast from an integer.
                default:                   
                    MessageBox.Show("Firmware Version " + firmwareVersion.ToString().Replace('_', '.') + " is not available. Please contact support.", "Firmware Version Error",
                        MessageBoxButtons.OK, MessageBoxIcon.Warning);    
                    retVal = false;
                    break;
            }
            
            return retVal;
        }

        /// <summary>
        /// Generic write.  Uses IOProxy.DeviceAddress as the target address for the request.
        /// </summary>
        /// <param name="address">The 8bit address used for write.</param>
        /// <param name="data">Bytes used for writing</param>
        public static void Write(uint address, byte[] data)
        {
            // A null data array throws on data.Length. When not connected, the message box is
            // shown before the lock is taken.
            if (!Connected) { MessageBox.Show(String.Format("Unable to process write request for address 0x{0:X}.  No device is connected.", address), "I/O Error", MessageBoxButtons.OK, MessageBoxIcon.Error);  return; }

            lock (IOProxy.lockThis)
            {
                // address is sent as an 8-bit register address after the 8-bit device address, so
                // 0x1A3 becomes register 0xA3.
                if (xUSBProtocol.i2cWrite((byte)(IOProxy.DeviceAddress), (byte)address, data.Length, data) != xUSBProtocol.Status.success)
                {
                    MessageBox.Show(String.Format("Unable to process write request for address 0x{0:X}.  No device is connected.", address), 
                            "I/O Error", 
                            MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                
            }
        }

        /// <summary>
        /// Generic read.  Uses IOProxy.DeviceAddress as the target address for the request.
        /// </summary>
        /// <param name="address">The 8bit address used for write.</param>
        /// <param name="size">The number of bytes to read.</param>
        /// <returns>A byte array if successful, null otherwise (error will be popped up).</returns>
        public static byte[] Read(uint address, int size)
        {
            // The buffer is allocated before the connection check, so a negative size throws an
            // OverflowException even when no device is connected.
            byte[] data = new byte[size];
            if (!Connected) { MessageBox.Show(String.Format("Unable to process read request for address 0x{0:X}.  No device is connected.", address), "I/O Error", MessageBoxButtons.OK, MessageBoxIcon.Error); return null; }

            lock (IOProxy.lockThis)
            {
                // data is passed by ref, so the array returned may be one the protocol layer
                // supplied rather than the one allocated here.
                if (xUSBProtocol.i2cRead((byte)(IOProxy.DeviceAddress), (byte)(address), size, ref data) != xUSBProtocol.Status.success)
                {
                    MessageBox.Show(String.Format("Unable to process read request for address 0x{0:X}.  "+
                        "Possible reasons: Target device on the I/O bus did not return ACK. "+
                        "Please ensure I/O power is on and you have the correct I/O device.", address), 
                        "I/O Error", 
                        MessageBoxButtons.OK, MessageBoxIcon.Error);                          
                    return null;
                }               
            }
            return data;
        }


        /// <summary>
        /// Execute a command
        /// </summary>
        /// <param name="command">Command to execute</param>
        private static Command ExecuteIO(Command command)
        {
            Command resultCommand = null;
            lock (IOProxy.lockThis)
            {
                // Called under the lock so the Manager cannot be rebuilt by a setter while a
                // command uses it.
                InitManager();

               switch (command.Name)
               {
                    case "UpdateFirmware":
                        break;

                    // The first three names are handled here without the Manager. "UpdateFirmware"
                    // returns null, and the other two build a reply from xUSBProtocol.GetVersion.
                    case "RequestGPIOFirmwareVersion":
                       resultCommand = new Command("GetVersionResult", "Version", new ParameterValue(xUSBProtocol.GetVersion()));
                       break;

                   case "WriteToDevice":
                       resultCommand = new Command("i2cReadResponse", "Data", new ParameterValue(xUSBProtocol.GetVersion()));
                       break;

                   default:
                       // Any other command name goes to the Manager synchronously, and its reply
                       // is returned as it is.
                       resultCommand = _manager.ExecuteSync(command); // for the children in our Device tree, we go the regular way
                       break;
               }
               System.Threading.Monitor.Pulse(lockThis);
            }
            return resultCommand;
        }


    /// <summary>
    /// mostly for TPS5450 EVM specific commands
    /// </summary>
    public static bool ExecuteUSBCommand(ref USBCommand cmd)
    {
        // Lets callers that do not need the status use a single argument.
        USBStatus status = USBStatus.Success;
        // The command's status is kept in the shared field 'st'.
        bool retStatus = ExecuteUSBCommand(ref cmd, ref status);
        st = status;
        return retStatus;

    }

    /// <summary>
    /// mostly for TPS5450 EVM specific commands
    /// </summary>
    public static bool ExecuteUSBCommand(ref USBCommand cmd, ref USBStatus status)
    {
        byte readByte = 0;
        // Reset at entry so a caller's earlier value never leaks through. The EasyScale and SPI
        // branches do not assign it, so those commands always report Success.
        status = USBStatus.Success;

        if (!Connected)
        {
            status = USBStatus.Device_Not_Found;
             // The result is true only when the command ran with status Success.
             return false;
        }

        lock (IOProxy.lockThis)
        {

            switch (cmd.cmd)
            {
                case USBCommands.WriteReg:
                    // parm1 and parm2 are truncated to bytes, so a parm2 of 0x1FF writes 0xFF.
                    status = (USBStatus)xUSBProtocol.i2cWriteByteToRegister((byte)(IOProxy.DeviceAddress), (byte)cmd.parm1, (byte)cmd.parm2);
                    break;

                case USBCommands.ReadReg:
                    // parm2 is overwritten with the byte read, even when the status is not
                    // Success.
                    status = (USBStatus)xUSBProtocol.i2cReadByteFromRegister((byte)(IOProxy.DeviceAddress), (byte)cmd.parm1, ref readByte);
                    cmd.parm2 = readByte;
                    break;

                case USBCommands.WriteGPIO:
                    // The caller's mask is inverted before it is sent: bit_mask 0xF0 becomes 0x0F,
                    // and 0xff becomes 0x00.
                    byte tmpMask = (byte)~cmd.parm1;
                    byte tmpVal = (byte)cmd.parm2;
                    status = (USBStatus)xUSBProtocol.ReadWritePort0(tmpMask, tmpVal, ref readByte);
                    break;

                case USBCommands.ReadGPIO:
                    byte mask = 0xff;
                    status = (USBStatus)xUSBProtocol.ReadWritePort0(mask, 0, ref readByte);
                    // The port is read with mask 0xff and value 0, then the caller's mask is
                    // applied here. A read of 0xB6 with parm1 0x0F gives 0x06.
                    cmd.parm2 = (readByte & cmd.parm1);
                    break;

                case USBCommands.GenericWrite:
                    status = (USBStatus)xUSBProtocol.genericI2cWrite(cmd.data);
                    break;

                case USBCommands.GenericRead:
                    status = (USBStatus)xUSBProtocol.genericI2cRead((byte)cmd.parm1, cmd.parm2, cmd.parm3, ref cmd.data);
                    break;
                // The header of data is checked before the whole buffer goes to generalI2CAccess.
                // data[0] holds flags, data[1] is not used by the checks, and data[2] is the write
                // count when writing. A buffer shorter than three bytes throws
                // IndexOutOfRangeException.
                case USBCommands.GeneralAccess:
                    int where1 = cmd.data[1];
                    byte write_n = 0;
                    int writeByte_asAuxAddress = cmd.data[0] & 0x04;
                    byte where = 1;
                    byte read_n = 0;

                    // Flag 0x10 means a write comes first. The write bytes then take data[3]
                    // onward, so the read fields begin at index 2 + write_n.
                    if ((cmd.data[0] & 0x10) != 0) // writing then reading, else just reading
                    {
                        write_n = cmd.data[2];
                        where = (byte)(2 + write_n);
                    }

                    // Rejects a write count larger than the buffer less its first two bytes, e.g.
                    // write_n 70 in a 64-byte buffer.
                    if (write_n > (cmd.data.Length - 2))
                    {
                        throw new Exception("IOProxy.ExecuteUSBCommand: Write length is too long.  Operation aborted.");
                    }
                    // Flag 0x20 enables the read fields. Flag 0x01 skips one byte at index where,
                    // and flag 0x04 takes the read count from the next byte. For example, data[0]
                    // = 0x35 and data[2] = 3 give where = 5, skip data[5], and read the count from
                    // data[6].
                    if ((cmd.data[0] & 0x20) != 0)
                    {
                        // read device address starts at 1 if was only writing, else "where"
                        if ((cmd.data[0] & 0x01) != 0) // read starts at address...
                        {
                            // Positions 64 and beyond throw instead of indexing, since the header
                            // fields must lie within the first 64 bytes.
                            if (where < 64)
                            {
                                byte tmp = cmd.data[where++];
                            }
                            else
                            {
                                throw new Exception("IOProxy.ExecuteUSBCommand: Read device address is placed too far away in output data.  Operation aborted.");
                            }
                        }
                        // Without flag 0x04, a read defaults to one byte.
                        if (writeByte_asAuxAddress != 0) // read length/address !=0.  Should set it back when done writing...
                        {
                            if (where < 64)
                            {
                                read_n = cmd.data[where];
                            }
                            else
                            {
                                throw new Exception("IOProxy.ExecuteUSBCommand: Read data count is placed too far away in output data.  Operation aborted.");
                            }
                        }
                        else
                        {
                            read_n = 1;
                        }
                    }
                    // execute command
                    if (read_n > 62)
                    {
                        // Any count from data above 62 throws before the device is touched, so 70
                        // in data[6] aborts the command.
                        throw new Exception("IOProxy.ExecuteUSBCommand: Requested read count is too large.  Operation aborted.");
                    }
                    // The protocol receives the buffer by ref, so any read data comes back in
                    // cmd.data.
                    status = (USBStatus)xUSBProtocol.generalI2CAccess(ref cmd.data);
                    break;

                case USBCommands.EasyScaleWrite:
                    // data[0] to data[3] carry the device address, register, value and GPIO bit.
                    // Any nonzero data[4] or data[5] sets use_ack or release_state. The bus timing
                    // comes from the static EasyScale period fields, not from the command.
                    WriteEasyScaleByte(cmd.data[0], cmd.data[1], cmd.data[2], cmd.data[3],
                        (cmd.data[4] != 0), (cmd.data[5] != 0), EasyScaleBitPeriod,
                        EasyScaleStartStopPeriod, EasyScaleTimeOutPeriod);
                    break;
                // The SPI calls' return values are not assigned, so these commands report Success
                // whatever the transfer did.
                case USBCommands.SPIRead:
                    xUSBProtocol.SPIRead(ref cmd.data);
                    break;
                case USBCommands.SPIWrite:
                    xUSBProtocol.SPIWrite(ref cmd.data);
                    break;
                case USBCommands.ADS7870Convert:
                    status = (USBStatus)xUSBProtocol.ADS7870Convert(ref cmd.data);
                    break;
            }
       }
       // Any branch that throws releases the lock through the lock statement before the exception
       // leaves.
       return (status == USBStatus.Success);

    }
    #endregion

        #region EVM specific implementation

        #region Converters

        /// <summary>
        /// Shows its own message box when not connected, then loads the image for the current
        /// FirmwareVersion through the other overload.
        /// </summary>
        public static bool UpdateFirmware()
        {
            if (!Connected)
            {
                MessageBox.Show("I/O Subsystem not functional, unable to load firmware version.  Check to see if device is connected.", "I/O Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }
            return UpdateFirmware(IOProxy.FirmwareVersion);
        }
        #endregion

        #region Generic access routines

        /// <summary>
        /// Write the GPIO pins connected to 0x21 device (the TI_USB) on the I2C side
        /// </summary>
        /// <param name="bit_mask">Per bit write mask with a 1 = DO NOT write to the bit position</param>
        /// <param name="bit_states">State of the bit positions specified in the bit_mask parameter</param>
        public static void WriteGPIO(byte bit_mask, byte bit_states)  
        {
            // The status is kept only in the shared field st, so callers get no result.
            USBCommand cmd = new USBCommand(USBCommands.WriteGPIO);        
            cmd.parm1 = bit_mask;
            cmd.parm2 = bit_states;
            IOProxy.ExecuteUSBCommand(ref cmd);
        }

        /// <summary>
        /// Read the GPIO pins connected to 0x21 device (the TI_USB) on the I2C side
        /// </summary>
        /// <param name="bit_mask">Per bit mask indicating which bits should be read and if they are masked out, they are returned as zero</param>
        /// <returns>masked bits of gpio byte</returns>
        public static byte ReadGPIO(byte bit_mask)  
        {            
            // On failure parm2 still holds the masked readByte, so a failed read is returned as an
            // ordinary byte.
            USBCommand cmd = new USBCommand(USBCommands.ReadGPIO); 
            cmd.parm1 = bit_mask;
            IOProxy.ExecuteUSBCommand(ref cmd);
            return (byte)cmd.parm2;
        }
        #endregion

        #region EasyScale Routines

        /// <summary>
        /// Converts seconds to a device count in 2 µs steps above an offset of 24.25 µs, rounding
        /// half up. For example, 33.33 µs gives 4.54, which becomes 5. Results below 0.1, such as
        /// 10 µs giving -7.1, become 1. A value between 0.1 and 0.5 truncates to 0.
        /// </summary>
        static int GetEasyScaleTimeCount(double time)
        {
            double ct = ((time - 24.25e-6) / 2e-6);
            if (ct < 0.1) ct = 1.0;
            return (int)(ct + 0.5);
        }

        /// <summary>
        /// Uses the same formula as GetEasyScaleTimeCount. With the default 75 µs it gives (75 -
        /// 24.25) / 2 = 25.375, which becomes 25.
        /// </summary>
        static int GetEasyScaleTimeOutCount(double time)
        {
            double ct = ((time - 24.25e-6) / 2e-6);
            if (ct < 0.1) ct = 1.0;
            return (int)(ct + 0.5);
        }

        // this one feeds the command list to the USBMux GPIO port to write 
        // right address (page: 19, address: 30 for TPS654xx) for EasyScale devices
        public static void WriteEasyScaleByte(byte dev_addr, byte reg_addr, byte data, int bit, bool use_ack, bool release_state, double bit_period, double start_stop_time, double time_out_period)
        {
            // Builds one 64-byte general-access buffer. Bytes 0 and 1 are a header filled in last,
            // and the script starts at index 2.
            byte[] s = new byte[64];
            int wr = 2;

            // SUPPOSE WE HAVE FR = 1.2 MHz => T = 833 nSec, GPIO functions on P0.2....
            s[wr++] = (byte)(0xc0 | ((GetEasyScaleTimeCount(start_stop_time) >> 8) & 0x0f));
            // Each timing pair is an opcode nibble (0xC, 0xD, 0xE or 0xF) joined to the top four
            // bits of a 12-bit count, followed by the low eight bits. A count of 25 gives 0xF0,
            // 0x19. Counts above 0xFFF lose their upper bits.
            s[wr++] = (byte)(GetEasyScaleTimeCount(start_stop_time) & 0xff); // start stop time: 25 nS <==> 0x0A

            s[wr++] = (byte)(0xd0 | ((GetEasyScaleTimeCount(bit_period / 3.0) >> 8) & 0x0f));
            s[wr++] = (byte)(GetEasyScaleTimeCount(bit_period / 3.0) & 0xff); // short bit period: 8us = 9.6e-06 <==> 0x04

            s[wr++] = (byte)(0xe0 | ((GetEasyScaleTimeCount(bit_period * 2.0 / 3.0) >> 8) & 0x0f));
            s[wr++] = (byte)(GetEasyScaleTimeCount(bit_period * 2.0 / 3.0) & 0xff); // long bit period: 17us = 20.4e-06 <==> 0x09
            
            s[wr++] = (byte)(0xf0 | ((GetEasyScaleTimeOutCount(time_out_period) >> 8) & 0x0f));
            s[wr++] = (byte)(GetEasyScaleTimeOutCount(time_out_period) & 0xff); // time_out in case of no ack from device: 25us = 74.8 us <==> 0x1E

            // ok, load our bits...
            s[wr++] = (byte)(0x81 | ((bit & 0x07) << 1)); // release bus
            // The address goes out most significant bit first. Each bit takes two script bytes
            // built by GenerateEasyScaleBitStates, with 0x10 and 0x20 as the short and long time
            // codes.
            for (int i = 0; i < 8; i++)
            {
                GenerateEasyScaleBitStates(((dev_addr & (1 << (7 - i))) != 0), 0x10, 0x20, bit, out s[wr + 0], out s[wr + 1]);//short:0x4, long: 0x9
                wr += 2;
            }
            // In every single-byte opcode, bit & 0x07 is shifted into bits 1 to 3 and bit 0 holds
            // the line level. For GPIO bit 2, 0x80 | 0x04 = 0x84 and 0x81 | 0x04 = 0x85.
            s[wr++] = (byte)(0x80 | ((bit & 0x07) << 1));  // write 0
            s[wr++] = (byte)(0x81 | ((bit & 0x07) << 1));  // write 0, release bus
            GenerateEasyScaleBitStates(use_ack, 0x10, 0x20, bit, out s[wr + 0], out s[wr + 1]);//short:0x4, long: 0x9
            wr += 2;
            // write 2 bits of reg_add (should be 11 for TPS654)
            for (int i = 0; i < 2; i++)
            {
                // Only the low two bits of reg_addr are sent, bit 1 then bit 0, so reg_addr 0x07
                // sends 1, 1.
                GenerateEasyScaleBitStates(((reg_addr & (1 << (1 - i))) != 0), 0x10, 0x20, bit, out s[wr + 0], out s[wr + 1]);//short:0x4, long: 0x9
                wr += 2;
            }

            // write 5 bits of data
            for (int i = 0; i < 5; i++)
            {
                // Only the low five bits of data are sent, bit 4 down to bit 0. For example, 0x2A
                // sends 0, 1, 0, 1, 0.
                GenerateEasyScaleBitStates(((data & (1 << (4 - i))) != 0), 0x10, 0x20, bit, out s[wr + 0], out s[wr + 1]);//short:0x4, long: 0x9
                wr += 2;
            }            

            // final state: lets set GPIO2 line to "hi" state (as I2C interface), so we won't hurt I2C bus for devices...
            s[wr++] = (byte)(0x80 | ((bit & 0x07) << 1));  // write 0

            // These two extra bytes make the script 2 bytes longer when acknowledge is requested.
            if (use_ack) // add some dummy bits ... to not bother checking Acket...
            {
                s[wr++] = (byte)(0x81 | ((bit & 0x07) << 1));  // release bus
                s[wr++] = (byte)(0x31 | ((bit & 0x07) << 1));  // mask 1,0 and write 1
            }

            // release bus
            if (release_state)
            {
                // release_state picks the final line level: released (low bit 1) or driven low
                // (low bit 0).
                s[wr++] = (byte)(0x81 | ((bit & 0x07) << 1));  // release bus
            }
            else
            {
                s[wr++] = (byte)(0x80 | ((bit & 0x07) << 1));  // low
            }
            // set up for feedng to another "regular" blocking "I2C to USBMUX" lower level function
            s[0] = 0x02;
            // s[1] holds the script length. Without acknowledge it is 8 timing + 1 + 16 + 2 + 2 +
            // 4 + 10 + 1 + 1 = 45 bytes, or 47 with it, so the highest index used is 48, within
            // the 64-byte buffer.
            s[1] = (byte)(wr - 2);
            // The status of generalI2CAccess is not returned, so callers of WriteEasyScaleByte
            // cannot tell whether the write succeeded.
            xUSBProtocol.generalI2CAccess(ref s);
        }

        /// <summary>
        /// Encodes one bit as a low phase followed by a high phase. A 1 uses a short low and a long
        /// high, and a 0 the reverse.
        /// </summary>
        private static void GenerateEasyScaleBitStates(bool state, byte short_time, byte long_time, int bit, out byte low_part, out byte high_part)
        {
            if (state)
            {
                // For GPIO bit 2, a 1 gives 0x80 | 0x10 | 0x04 = 0x94, then 0x81 | 0x20 | 0x04 =
                // 0xA5. A 0 gives 0xA4, then 0x95.
                low_part = (byte)(0x80 | short_time | ((bit & 0x07) << 1));
                high_part = (byte)(0x81 | long_time | ((bit & 0x07) << 1));
            }
            else
            {
                low_part = (byte)(0x80 | long_time | ((bit & 0x07) << 1));
                high_part = (byte)(0x81 | short_time | ((bit & 0x07) << 1));
            }

        }

       #endregion

       #endregion
    }
}
