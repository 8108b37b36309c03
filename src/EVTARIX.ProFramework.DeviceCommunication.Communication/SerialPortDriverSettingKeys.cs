using System;

namespace EVTARIX.ProFramework.DeviceCommunication.Communication
{
    /// <summary>
    /// Keys for Serial Port specific parameters.
    /// </summary>
    public sealed class SerialPortDriverSettingKeys 
    {

        /// <summary>
        /// The key used to retrieve the Port Number for <see cref="EVTARIX.ProFramework.DeviceCommunication.Communication.SerialPortDriver">SerialPortDriver</see>. 
        /// </summary>
        public const String PortName = "PortName";

        /// <summary>
        /// The key used to retrieve the Port Boud Rate for <see cref="EVTARIX.ProFramework.DeviceCommunication.Communication.SerialPortDriver">SerialPortDriver</see>. 
        /// </summary>
        public const String PortBoundRate = "PortBoundRate";

        /// <summary>
        /// The key used to retrieve the Port Bits for <see cref="EVTARIX.ProFramework.DeviceCommunication.Communication.SerialPortDriver">SerialPortDriver</see>. 
        /// </summary>
        public const String PortDataBits = "PortDataBits";

        /// <summary>
        /// These keys are not among the settings that IOProxy puts into the serial driver
        /// dictionary.
        /// </summary>
        public const String ScanForDeviceRequest = "ScanForDeviceRequest";
        public const String ScanForDeviceResponce = "ScanForDeviceResponce";

    }


}
