namespace EVTARIX.ProFramework.DeviceCommunication.Common
{
	/// <summary>
	/// The DeviceScanResults class. 
	/// Used by the device scan.
	/// </summary>
	public class DeviceScanResults
	{
		/// <summary>
		/// Indicates if device was found.
		/// </summary>
		public readonly bool isDeviceFound;
		/// <summary>
		/// Device Name.
		/// </summary>
		public readonly string deviceName;

		/// <summary>
		/// Initializes a new instance of the DeviceScanResults class. 
		/// </summary>
		/// <param name="isDeviceFound">Value to set DeviceFound.</param>
		/// <param name="deviceName">Value to set DeviceName.</param>
		public DeviceScanResults(bool isDeviceFound, string deviceName)
		{
			this.isDeviceFound = isDeviceFound;
			this.deviceName = deviceName;
		}
	}
}
