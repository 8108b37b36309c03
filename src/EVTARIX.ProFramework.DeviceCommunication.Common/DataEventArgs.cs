using System;
namespace EVTARIX.ProFramework.DeviceCommunication.Common
{
	/// <summary>
	/// Object to pass along with events in Device Communication.
	/// </summary>
	/// <typeparam name="TData">Type of value to pass along.</typeparam>
	public class DataEventArgs<TData> : EventArgs
	{
		/// <summary>
		/// Readonly, so handlers share the value but cannot replace it.
		/// </summary>
		private readonly TData _value;

		/// <summary>
		/// Initializes a new instance of the DataEventArgs class.
		/// </summary>
		/// <param name="value">Object containing data to pass along with event.</param>
		public DataEventArgs(TData value)
		{
			_value = value;
		}

		/// <summary>
		/// Value contained on event.
		/// </summary>
		public TData Value
		{
			get { return _value; }
		}
	}
}
