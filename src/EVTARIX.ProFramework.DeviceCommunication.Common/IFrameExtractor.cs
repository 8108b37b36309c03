using System;
using System.Collections.Generic;

namespace EVTARIX.ProFramework.DeviceCommunication.Common
{
	/// <summary>
	/// Methods and properties that define a frame extractor.
	/// </summary>
	public interface IFrameExtractor
	{
		/// <summary>
		/// Initialize Module. Call before FrameTemplateFileName.
		/// </summary>
		void Init();
		/// <summary>
		/// Gets or sets the name of the frame template file name.
		/// </summary>
		/// <event cref="FrameExtractorErrorReceived">Raised when file does not exsist.</event>
		String FrameTemplateFileName {get; set;}
		
		/// <summary>
		/// Gets or sets the length of the frame.
		/// </summary>
		Int32 FrameLength {get; set;}

		/// <summary>
		/// Tries to extract a frame from the given frame list. 
		/// Call once for each frame in buffer to empty the buffer.
		/// </summary>
		/// <exception cref="ApplicationException">If a frame is not defined during extraction. The data stream needs updating for device.</exception>
		/// <event cref="FrameExtractorErrorReceived">Raised when this data is not valid.</event>
		/// <event cref="CommandReceived">Raised when this data is valid.</event>
        void CheckFrameStream(List<Byte> frameList);

		/// <summary>
		/// Convert a command into Raw bytes for sending to the device.
		/// </summary>
		/// <param name="command">Command to convert.</param>
		/// <returns>Raw Byte data to send to the device.</returns>
		Byte[] ConvertToRawData(Command command);

		/// <summary>
		/// Triggered every time a packet is received.
		/// </summary>
		event EventHandler<DataEventArgs<Command>> CommandReceived;

		/// <summary>
		/// Triggered every time Error is detected from Serial port.
		/// </summary>
		event EventHandler<DataEventArgs<CommunicationError>> FrameExtractorErrorReceived;

	}
}
