using System;

namespace EVTARIX.ProFramework.DeviceCommunication.Common
{
	/// <summary>
	/// Methods and properties that define a communication manager.
	/// </summary>
	public interface IManager 
	{
		/// <summary>
		/// Initialize Module. Call before Driver and FrameExtractor.
		/// </summary>
		void Init();
		/// <summary>
		/// Gets or Sets the Driver.
		/// </summary>
		IDriver Driver { get; set; }

		/// <summary>
		/// Gets or Sets the FrameExtractor.
		/// </summary>
		IFrameExtractor FrameExtractor { get; set; }

		/// <summary>
		/// Instantiate the devices objects, initialize them, and scan for the device.
		/// </summary>
		void ScanForDevice();

		/// <summary>
		/// Calls open on the Driver.
		/// </summary>
		void OpenConnection();

		/// <summary>
		/// Executes a command and waits until it replies to return. Returns null if a failure occurs.
		/// </summary>
		/// <param name="command">Command to execute.</param>
		/// <returns>Reply Command object.</returns>
		Command ExecuteSync(Command command);

		/// <summary>
		/// Executes a command in a new thread and returns immediately.
		/// </summary>
		/// <param name="command">Command to execute.</param>
		void Execute(Command command);

		/// <summary>
		/// Is Connection open.
		/// </summary>
		/// <returns>Connection open (true).</returns>
		bool IsConnectionOpen { get; }

		/// <summary>
		/// Call close on the Driver.
		/// </summary>
		void CloseConnection();

		/// <summary>
		/// Destroy the driver and frame extractor. Call init again before reuse.
		/// </summary>
		void Dispose();

		#region Event Definitions
		/// <summary>
		/// Triggered when communication or extraction error is detected.
		/// </summary>
		event EventHandler<DataEventArgs<CommunicationError>> ErrorReceived;

		/// <summary>
		/// Triggered after command is executed and device replies with same command.
		/// </summary>
		event EventHandler<DataEventArgs<Command>> CommandReceived;

		/// <summary>
		/// Triggered before the command is sent to the device.
		/// </summary>
		event EventHandler<DataEventArgs<Command>> CommandExecuting;

		/// <summary>
		/// Triggered after scan is completed.
		/// </summary>
		event EventHandler<DataEventArgs<DeviceScanResults>> DeviceScanCompleted;
		#endregion
	}
}
