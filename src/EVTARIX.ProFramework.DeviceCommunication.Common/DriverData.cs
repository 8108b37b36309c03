using System;
namespace EVTARIX.ProFramework.DeviceCommunication.Common
{
	/// <summary>
	/// The DriverData class. 
	/// Used to transfer data with in DeviceCommunication.
	/// </summary>
	public class DriverData
	{

		/// <summary>
		/// Store Data.
		/// </summary>
		public Byte[] Data;

		/// <summary>
		/// Initializes a new instance of the DriverData class.
		/// </summary>
		/// <param name="Data">Data to initialize with.</param>
		public DriverData(Byte[] Data)
		{
			this.Data = Data;
		}
	}
}
