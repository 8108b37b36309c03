namespace EVTARIX.ProFramework.DeviceCommunication.Common
{
    /// <summary>
    /// Communication error. 
    /// Returned by the driver and frame extractor.
    /// </summary>
    public class CommunicationError
    {
		/// <summary>
		/// Error Message.
		/// </summary>
        public readonly string ErrorMessage;

		/// <summary>
		/// Initializes a new instance of the CommunicationError class.
		/// </summary>
		/// <param name="errorMessage">Error Message.</param>
        public CommunicationError(string errorMessage)
        {
            ErrorMessage = errorMessage;
        }
    }
}
