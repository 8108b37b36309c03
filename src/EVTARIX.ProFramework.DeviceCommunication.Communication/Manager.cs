/*
 * Joins a byte-level driver and a frame extractor into one command channel. Bytes the driver
 * reports are appended to a shared buffer and handed to the extractor. Commands and errors that
 * the extractor decodes, plus driver errors and scan results, are raised again as this class's own
 * events. Outgoing commands are turned into raw bytes by the extractor and written through the
 * driver, either without waiting or by reading the reply at once in ExecuteSync. Driver and
 * FrameExtractor must be assigned before Init, and Init must run before any other call, because it
 * wires the handlers and initializes both collaborators.
 */
using System;
using System.Collections.Generic;
using EVTARIX.ProFramework.DeviceCommunication.Common;
using EVTARIX.ProFramework.DeviceCommunication.Common.Collections;

namespace EVTARIX.ProFramework.DeviceCommunication.Communication
{
    public class Manager : IManager
    {
        private Dictionary<string, string> _driverSettings;
        private IDriver _driver;
        private ISettings _settings;

        private IFrameExtractor _frameExtractor;

        /// <summary>
        /// Holds received bytes across several driver notifications, so a frame split over chunks
        /// can still be recognized. CheckFrameStream gets this same list, so removing the bytes it
        /// has used is up to the extractor. ExecuteSync clears it before loading a reply.
        /// </summary>
        private List<byte> _buffer = new List<byte>();

        /// <summary>
        /// Disposes the driver, if one was assigned, even when Dispose is never called.
        /// </summary>
        ~Manager()
        {
            if (_driver != null)
            {
                _driver.Dispose();
            }
        }

        #region Events
        public event EventHandler<DataEventArgs<DeviceScanResults>> DeviceScanCompleted;
        protected virtual void OnRaiseDeviceScanCompleted(DataEventArgs<DeviceScanResults> e)
        {
            // The delegate is copied to a local so that a handler unsubscribing between the null
            // check and the call cannot cause a null dereference; the other three raisers use the
            // same pattern.
            EventHandler<DataEventArgs<DeviceScanResults>> handler = DeviceScanCompleted;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        public event EventHandler<DataEventArgs<CommunicationError>> ErrorReceived;
        protected virtual void OnRaiseErrorReceived(DataEventArgs<CommunicationError> e)
        {
            EventHandler<DataEventArgs<CommunicationError>> handler = ErrorReceived;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        public event EventHandler<DataEventArgs<Command>> CommandReceived;
        protected virtual void OnRaiseCommandReceived(DataEventArgs<Command> e)
        {
            EventHandler<DataEventArgs<Command>> handler = CommandReceived;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        public event EventHandler<DataEventArgs<Command>> CommandExecuting;
        protected virtual void OnRaiseCommandExecuting(DataEventArgs<Command> e)
        {
            EventHandler<DataEventArgs<Command>> handler = CommandExecuting;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// Called by driver when scann completed
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void _driver_DeviceScanCompleted(object sender, DataEventArgs<DeviceScanResults> e)
        {
            OnRaiseDeviceScanCompleted(e);
        }

        void _driver_DriverErrorReceived(object sender, DataEventArgs<CommunicationError> e)
        {
            OnRaiseErrorReceived(e);
        }

        void _frameExtractor_CommandReceived(object sender, DataEventArgs<Command> e)
        {
            OnRaiseCommandReceived(e);
        }

        void _frameExtractor_FrameExtractorErrorReceived(object sender, DataEventArgs<CommunicationError> e)
        {
            OnRaiseErrorReceived(e);
        }

        /// <summary>
        /// Each chunk is appended to the shared buffer and the whole buffer is rescanned. Any frame
        /// it completes comes back through _frameExtractor_CommandReceived as CommandReceived.
        /// </summary>
        void _driver_DriverDataReceived(object sender, DataEventArgs<DriverData> e)
        {
            for (long i = 0; i < e.Value.Data.Length; i++)
            {
                _buffer.Add(e.Value.Data[i]);
            }

            _frameExtractor.CheckFrameStream(_buffer);
        }

        #endregion

        #region Functions -------------------

        /// <summary>
        /// Handlers are attached before each Init call, so events raised during Init reach this
        /// manager. SerialPortDriver.Init, for example, raises DeviceScanCompleted at once when a
        /// fixed port is configured. Calling Init again subscribes the handlers again.
        /// </summary>
        public void Init()
        {
            _frameExtractor.CommandReceived += new EventHandler<DataEventArgs<Command>>(_frameExtractor_CommandReceived);
            _frameExtractor.FrameExtractorErrorReceived += new EventHandler<DataEventArgs<CommunicationError>>(_frameExtractor_FrameExtractorErrorReceived);
            _frameExtractor.Init();

            _driver.DriverDataReceived += new EventHandler<DataEventArgs<DriverData>>(_driver_DriverDataReceived);
            _driver.DriverErrorReceived += new EventHandler<DataEventArgs<CommunicationError>>(_driver_DriverErrorReceived);
            _driver.DeviceScanCompleted += new EventHandler<DataEventArgs<DeviceScanResults>> (_driver_DeviceScanCompleted);
            _driver.Init();
        }

        public void OpenConnection()
        {
            _driver.Open();
        }

        public void CloseConnection()
        {
            _driver.Close();
        }

        public void Dispose()
        {
            _driver.Dispose();
        }

        public void Execute(Command command)
        {
            // Listeners see the command before its bytes are written. The reply, if any, arrives
            // later through DriverDataReceived.
            OnRaiseCommandExecuting(new DataEventArgs<Command>(command));
            _driver.Write( _frameExtractor.ConvertToRawData(command) );
        }

        public Command ExecuteSync(Command command)
        {
            Command returnCommand = null;
            OnRaiseCommandExecuting(new DataEventArgs<Command>(command));

            _driver.Write(_frameExtractor.ConvertToRawData(command));
            // Reads only the bytes the driver has already received. With SerialPortDriver that is
            // BytesToRead at this moment, so a reply still in transit yields an empty array and a
            // null result.
            byte[] aResponce = _driver.Read(null);
            
            _buffer.Clear();
            for (long i = 0; i < aResponce.Length; i++)
            {
                _buffer.Add(aResponce[i]);
            }
            
            // Captures the command the extractor raises while scanning the reply; if it raises
            // several, the last one wins. The handler is removed right after the scan, so later
            // asynchronous frames cannot overwrite the result. Because Init also subscribed this
            // manager to the extractor, CommandReceived listeners see the reply as well.
            EventHandler<DataEventArgs<Command>> responseHandler = new EventHandler<DataEventArgs<Command>>(
                delegate(object sender, DataEventArgs<Command> e)
                {
                    returnCommand = e.Value;
                }
            );
            _frameExtractor.CommandReceived += responseHandler;

            _frameExtractor.CheckFrameStream(_buffer);
            _frameExtractor.CommandReceived -= responseHandler;
            
            return returnCommand;
        }

        
        public bool IsConnectionOpen
        {
            get
            {
                return _driver.IsOpen;
            }
        }

        public void ScanForDevice()
        {
            // The scan is announced as a pseudo-command named "ScanForDevice" with no data. The
            // connection is closed before the driver starts scanning, and the result arrives later
            // as DeviceScanCompleted.
            OnRaiseCommandExecuting(new DataEventArgs<Command>(new Command("ScanForDevice", null)));
            CloseConnection();
            _driver.ScanForDevice();
        }
        #endregion

        #region Properties -------------------

        public IDriver Driver
        {
            get
            {
                return _driver;
            }
            set
            {
                _driver = value;
            }
        }

        public IFrameExtractor FrameExtractor
        {
            get
            {
                return _frameExtractor;
            }
            set
            {
                _frameExtractor = value;
            }
        }
        #endregion
    }
}
