using System;
using System.Collections.Generic;

namespace EVTARIX.ProFramework.DeviceCommunication.Common
{
	/// <summary>
	/// Methods and properties that define a driver for a particular communications protocol.
	/// </summary>
	public interface IDriver
	{
		/// <summary>
		/// Initialize Module. Call before Open.
		/// </summary>
		void Init();
		/// <summary>
		/// Get/Set the driver settings.
		/// </summary>
		System.Collections.Generic.Dictionary<string, string> Settings { get; set; }

		/// <summary>
		/// Scan for a device on the port. Triggers the DeviceScanComplete event
		/// </summary>
		/// <exception cref="ApplicationException">If no port, or not yet open.</exception>
		void ScanForDevice();
		/// <summary>
		/// Open the port for communcation. Must call after settings, and before read/write.
		/// </summary>
		/// <exception cref="ApplicationException">If settings not configured.</exception>
		void Open();
		/// <summary>
		/// Close the port from communicaitons.
		/// </summary>
		void Close();
		/// <summary>
		/// Destroy the instance. After calling Dispose, you must call Init again before reusing.
		/// </summary>
		void Dispose();
		/// <summary>
		/// Reads a set of bytes from the port. By default returns al data in the buffer.
		/// </summary>
		/// <param name="parameters">Array of parameters to change the functionality of this method.</param>
		/// <returns>A Byte Array of the bytes read from the port.</returns>
		/// <exception cref="ApplicationException">If port write fails.</exception>
		Byte[] Read(Byte[] parameters);
		/// <summary>
		/// Writes a set of bytes to the port.
		/// </summary>
		/// <param name="data">Byte array to write to the port.</param>
		/// <event cref="DriverErrorReceived">Raised when this data is not valid.</event>
		/// <exception cref="ApplicationException">If port write fails.</exception>
		void Write(Byte[] data);

		/// <summary>
		/// Gets the current number of bytes waiting in the port.
		/// </summary>
		long BytesToRead { get; }

		/// <summary>
		/// Gets a boolean to indicate if the port is open for communications.
		/// </summary>
		bool IsOpen { get; }

		#region Event definitions
		/// <summary>
		/// Triggered after ScanForDevice method.
		/// </summary>
		event EventHandler<DataEventArgs<DeviceScanResults>> DeviceScanCompleted;

		/// <summary>
		/// Triggered when Data is ready from the Serial port. 
		/// </summary>
		event EventHandler<DataEventArgs<DriverData>> DriverDataReceived;

		/// <summary>
		/// Triggered when Error is detected from Serial port.
		/// </summary>
		event EventHandler<DataEventArgs<CommunicationError>> DriverErrorReceived;
		#endregion
	}
}
