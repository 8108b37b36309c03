/*
 * Drives a System.IO.Ports serial port configured from a string dictionary and reports failures
 * through DriverErrorReceived instead of throwing. Init validates the settings, builds a new port
 * and routes its data and error notifications to this driver's events; Open, Write, Read and Close
 * then act on that port. When PortName is "Auto", ScanForDevice runs a BackgroundWorker that walks
 * the Plug and Play devices through WMI and probes the first matching serial port with a
 * request/response exchange taken from the settings. When the probe matches, the worker sets the
 * port name and raises DeviceScanCompleted. Settings must be assigned before Init, and Init must
 * run before Open or a scan.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using EVTARIX.ProFramework.DeviceCommunication.Common;
using System.Management;
using EVTARIX.ProFramework.DeviceCommunication.Common.Collections;


namespace EVTARIX.ProFramework.DeviceCommunication.Communication
{
    public class SerialPortDriver : IDriver
    {
        /// <summary>
        /// "Auto" means no fixed port. Open refuses to run until a successful scan replaces this
        /// value with a real name.
        /// </summary>
        private string _PortName = "Auto";
        /// <summary>
        /// These defaults are overwritten by AreSettingsValid. A failed TryParse still writes 0
        /// into the field.
        /// </summary>
        private int _PortBoundRate = 57600;
        private int _PortDataBits = 8;
        private BackgroundWorker _worker;

        private System.IO.Ports.SerialPort _SerialPort;
        /// <summary>
        /// This flag, not the port's own state, gates Write and is what IsOpen reports. Only a
        /// successful Open sets it; Close, Dispose and a failed Write clear it.
        /// </summary>
        private bool _IsOpen = false;

        private Dictionary<string, string> _settings;



        /// <summary>
        /// Retrieve the name of device's serial port
        /// </summary>
        /// <returns></returns>
        private string[] GetSerialPortNames()
        {
            return System.IO.Ports.SerialPort.GetPortNames();
        }

        /// <summary>
        /// Checks the required keys in a fixed order and reports only the first problem as an error
        /// event before returning false. The fields are stored as it goes, so a failure can leave
        /// them partly updated. A missing dictionary (Settings never assigned) is the first failure
        /// case. The scan keys are required only for "Auto", because worker_DoWork indexes them.
        /// For example, PortName "COM3", PortBoundRate "57600" and PortDataBits "8" pass, but the
        /// same values with PortName "Auto" fail at ScanForDeviceResponce.
        /// </summary>
        private bool AreSettingsValid(Dictionary<string, string> settings)
        {
            if (_settings == null)
            {
                OnRaiseErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("Serial port settings is null")));
                return false;
            }

            if (!settings.ContainsKey("PortName"))
            {
                OnRaiseErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("The Port Name is not found in the settings.")));
                return false;
            }
            _PortName = settings["PortName"];
            if (_PortName == "Auto")
            {
                if (!_settings.ContainsKey("ScanForDeviceResponce"))
                {
                    OnRaiseErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("Driver settings file does not contain ScanForDeviceResponce")));
                    return false;
                }
                if (!_settings.ContainsKey("ScanForDeviceRequest"))
                {
                    OnRaiseErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("Driver settings file does not contain ScanForDeviceRequest")));
                    return false;
                }
            }

            if (!settings.ContainsKey("PortBoundRate"))
            {
                OnRaiseErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("The Port Bound Rate is not found in the settings.")));
                return false;
            }
            if (!int.TryParse(settings["PortBoundRate"], out _PortBoundRate))
            {
                OnRaiseErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("The Port Bound Rate is not a number.")));
                return false;
            }

            if (!settings.ContainsKey("PortDataBits"))
            {
                OnRaiseErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("The Port Data Bits value is not found in the settings.")));
                return false;
            }
            if (!int.TryParse(settings["PortDataBits"], out _PortDataBits))
            {
                OnRaiseErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("The Port Data Bits is not a number.")));
                return false;
            }

            return true;
        }





        #region IDriver Members ******************
        #region Events ---------------------------

        public event EventHandler<DataEventArgs<DeviceScanResults>> DeviceScanCompleted;
        protected virtual void OnRaiseDeviceScanCompleted(DataEventArgs<DeviceScanResults> e)
        {
            EventHandler<DataEventArgs<DeviceScanResults>> handler = DeviceScanCompleted;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        public event EventHandler<DataEventArgs<DriverData>> DriverDataReceived;
        protected virtual void OnRaiseDataReceived(DataEventArgs<DriverData> e)
        {
            EventHandler<DataEventArgs<DriverData>> handler = DriverDataReceived;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        public event EventHandler<DataEventArgs<CommunicationError>> DriverErrorReceived;
        protected virtual void OnRaiseErrorReceived(DataEventArgs<CommunicationError> e)
        {
            EventHandler<DataEventArgs<CommunicationError>> handler = DriverErrorReceived;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        /// <summary>
        /// Handles the result of the device scan
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void worker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // Cancelled is checked before anything else, because reading Result of a cancelled run
            // throws. A cancelled scan raises no event at all.
            if (e.Cancelled) return;
            if (e.Error != null)
            {
                // A failed scan raises an unsuccessful DeviceScanCompleted with "Auto", then an
                // error event carrying the exception message.
                OnRaiseDeviceScanCompleted(new DataEventArgs<DeviceScanResults>(new DeviceScanResults(false, "Auto")));
                OnRaiseErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("Error during scannig: " + e.Error.Message)));
                return;
            }
            string PortName = e.Result.ToString();

            if (PortName != "NotFound")
            {
                // The name is applied and success is raised only if the port is closed or has a
                // different name. ScanForDevice closes the port first, so normally the name is
                // applied. This needs _SerialPort, which Init creates.
                if (!_SerialPort.IsOpen || (_SerialPort.PortName != _PortName))
                {
                    _PortName = PortName;
                    _SerialPort.PortName = _PortName;
                    OnRaiseDeviceScanCompleted(new DataEventArgs<DeviceScanResults>(new DeviceScanResults(true, _PortName)));
                }
            }
            else
            {
                OnRaiseDeviceScanCompleted(new DataEventArgs<DeviceScanResults>(new DeviceScanResults(false, "Auto")));
            }
        }



        /// <summary>
        /// Scan Port from port's list and try to find device
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void worker_DoWork(object sender, DoWorkEventArgs e)
        {
            // Runs on a worker thread. Cancellation is checked once per WMI object, so a cancel
            // takes effect only between devices.
            BackgroundWorker worker = sender as BackgroundWorker;

            String name = "NotFound";
            ManagementObjectSearcher searcher = new ManagementObjectSearcher(@"SELECT * FROM Win32_PnPentity");
            bool bIsDeviceFound = false;

            foreach (ManagementObject obj in searcher.Get())
            {
                if (worker.CancellationPending)
                {
                    e.Cancel = true;
                    break;
                }
                if (obj["Caption"] != null)
                {
                    if (obj["Caption"].ToString().Contains("TLC59xxEVM"))
                    {
                        // Strips the marker text with its " (" and then every parenthesis. A
                        // caption of the marker, a space and "(COM5)" therefore leaves "COM5".
                        name = obj["Caption"].ToString().Replace("TLC59xxEVM (", "").Replace(")", "");
                        
                        name = name.Replace("(", "").Replace(")", "");

                        // look for TLC59xxEVM response
                        Dictionary<string, string> settings = e.Argument as Dictionary<string, string>;


                        // A local port is used for the probe so the driver's port keeps its state
                        // and handlers.
                        System.IO.Ports.SerialPort probePort = new System.IO.Ports.SerialPort();
                        // int.Parse throws on a bad value. The exception ends the work and reaches
                        // worker_RunWorkerCompleted as e.Error.
                        probePort.BaudRate = int.Parse(settings["PortBoundRate"]);
                        probePort.DataBits = int.Parse(settings["PortDataBits"]);

                        probePort.Parity = System.IO.Ports.Parity.None;
                        probePort.StopBits = System.IO.Ports.StopBits.One;


                        byte[] inRequest;

                        inRequest = Utils.ToByteArray(settings["ScanForDeviceRequest"]);
                        probePort.PortName = name;
                        
                        try
                        {
                            probePort.Open();
                            // Keeps the garbage collector from finalizing the base stream while
                            // the port is open. The finally block re-registers the stream for
                            // finalization before Close.
                            GC.SuppressFinalize(probePort.BaseStream);
                            probePort.Write(inRequest, 0, inRequest.Length);
                            // After a fixed 50 ms wait, only the bytes already received are read.
                            // A slower device gives a short reply, which fails the comparison and
                            // counts as not found.
                            System.Threading.Thread.Sleep(50);
                            byte[] outResponce = new byte[probePort.BytesToRead];
                            probePort.Read(outResponce, 0, outResponce.Length);

                            // The hex text of the reply must equal the configured
                            // ScanForDeviceResponce exactly, so that setting has to use the same
                            // format Utils.ToHexString produces.
                            if (Utils.ToHexString(outResponce) == settings["ScanForDeviceResponce"])
                            {
                                bIsDeviceFound = true;
                                break;
                            }
                        }
                        finally
                        {
                            if (probePort.IsOpen)
                            {
                                GC.ReRegisterForFinalize(probePort.BaseStream);
                            }
                            probePort.Close();
                        }

                        // Only the first device whose caption matches is probed, whether or not
                        // its reply matched.
                        break;
                    }
                }
            }
            
            if (bIsDeviceFound)
            {
                e.Result = name;
            }
            else
            {
                // "NotFound" is the sentinel that worker_RunWorkerCompleted tests for.
                e.Result = "NotFound";
            }
        }

        void _SerialPort_ErrorReceived(object sender, System.IO.Ports.SerialErrorReceivedEventArgs e)
        {
            OnRaiseErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("Serial port driver exception: " + e.ToString())));
        }

        /// <summary>
        /// SerialPort raises DataReceived on a secondary thread, so DriverDataReceived and its
        /// subscribers run there too. Each notification carries only the bytes available right now,
        /// and one frame may span several notifications.
        /// </summary>
        void _SerialPort_DataReceived(object sender, System.IO.Ports.SerialDataReceivedEventArgs e)
        {
            OnRaiseDataReceived(new DataEventArgs<DriverData>(new DriverData(Read(null))));
        }

        #endregion

        #region Functions ------------------------

        /// <summary>
        /// Returns quietly when validation fails, because the error event has already been raised.
        /// Dispose runs first, which cancels a running scan and closes and disposes any previous
        /// port before it is replaced. With a fixed name, success is reported at once without
        /// opening the port.
        /// </summary>
        public void Init()
        {
            if (!AreSettingsValid(_settings))
            {
                return;
            }
            Dispose();
            _SerialPort = new System.IO.Ports.SerialPort();
            _SerialPort.BaudRate = _PortBoundRate;
            _SerialPort.Parity = System.IO.Ports.Parity.None;
            _SerialPort.DataBits = _PortDataBits;
            _SerialPort.StopBits = System.IO.Ports.StopBits.One;
            _SerialPort.ReadBufferSize = 8192;
            _SerialPort.WriteBufferSize = 8192;
            //if port is specified set it
            if (_PortName != "Auto")
            {
                _SerialPort.PortName = _PortName;
                OnRaiseDeviceScanCompleted(new DataEventArgs<DeviceScanResults>(new DeviceScanResults(true, _PortName)));
            }
            _SerialPort.DataReceived += new System.IO.Ports.SerialDataReceivedEventHandler(_SerialPort_DataReceived);
            _SerialPort.ErrorReceived += new System.IO.Ports.SerialErrorReceivedEventHandler(_SerialPort_ErrorReceived);
        }

        public void Open()
        {
            if (_PortName == "Auto")
            {
                // "Auto" is rejected here, so ScanForDevice must find the device before Open can
                // succeed.
                OnRaiseErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("Cannot open serial port '" + _PortName + "'. Port name is not defined. ")));
                return;
            }
            try
            {
                _SerialPort.Open();
                // Same finalization suppression as in the probe.
                GC.SuppressFinalize(_SerialPort.BaseStream);
                _IsOpen = true;
            }
            catch (Exception ex)
            {
                // A failed open is reported as an event, and _IsOpen stays false.
                OnRaiseErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("Cannot open serial port '" + _PortName + "'. Exception: " + ex.ToString())));
            }
        }

        /// <summary>
        /// The parameters are not used. Exactly BytesToRead bytes are read one at a time, so
        /// nothing available yields an empty array.
        /// </summary>
        public byte[] Read(byte[] parameters)
        {
            byte[] returnBuffer = new byte[BytesToRead];

            for (long i = 0; i < returnBuffer.LongLength; i++)
            {
                returnBuffer[i] = (byte)_SerialPort.ReadByte();
            }

            return returnBuffer;
        }

        public void Write(byte[] data)
        {
            // While the flag is false, the data is dropped with no error. A failed write clears
            // the flag, so later writes are dropped until Open succeeds again.
            if (_IsOpen)
            {
                try
                {
                    _SerialPort.Write(data, 0, data.Length);
                }
                catch (Exception ex)
                {
                    _IsOpen = false;
                    OnRaiseErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("Cannot write data to the serial port." + ex.Message)));
                }
            }
        }

        public long BytesToRead
        {
            get
            {
                return _SerialPort.BytesToRead;
            }
        }

        public bool IsOpen
        {
            get
            {
                return _IsOpen;
            }
        }

        public void Close()
        {
            // The flag is cleared before closing, so it reads false even though errors from Close
            // are swallowed.
            _IsOpen = false;

            if (_SerialPort != null && _SerialPort.IsOpen)
            {
                try
                {
                    _SerialPort.Close();
                }
                catch
                {
                    // Do nothing.
                }
            }
        }

        public void Dispose()
        {
            //if scanning for device is running
            //cancel it
            if (_worker != null && _worker.IsBusy)
            {
                // CancelAsync only requests a stop. The worker ends at its next per-device check.
                _worker.CancelAsync();
            }
            _IsOpen = false;
            if (_SerialPort != null)
            {
                if (_SerialPort.IsOpen)
                {
                    _SerialPort.Close();
                }

                _SerialPort.Dispose();
            }
        }

        public void ScanForDevice()
        {
            // A running scan is asked to cancel but not waited for. The new worker replaces the
            // reference while the old one winds down; both use the same completion handler, and
            // the old one returns early if it stopped on the cancel request.
            Close();
            if (_worker != null && _worker.IsBusy)
            {
                _worker.CancelAsync();
            }
            _worker = new BackgroundWorker();
            _worker.WorkerSupportsCancellation = true;
            _worker.DoWork += new DoWorkEventHandler(worker_DoWork);
            _worker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(worker_RunWorkerCompleted);
            // The settings dictionary is handed to the worker, which reads the probe settings
            // from it.
            _worker.RunWorkerAsync(_settings);

        }
        #endregion
        #endregion

        #region ISettings Members


        /// <summary>
        /// Must be assigned before Init. The same dictionary instance is passed to the scan worker
        /// and read there on another thread.
        /// </summary>
        public Dictionary<string, string> Settings
        {
            get
            {
                return _settings;
            }
            set
            {
                _settings = value;
            }
        }

        #endregion
    }
}
