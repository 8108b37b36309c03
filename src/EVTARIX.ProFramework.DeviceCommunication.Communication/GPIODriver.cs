/*
 * Drives a GPIO device over USB HID through a UsbHid connector. Init creates the connector and
 * checks for the device, reporting the result through DeviceScanCompleted, and it must run before
 * Open, Read, Write or ScanForDevice. Write copies data into a 65-byte report and sends it with
 * sendAndReceive, which blocks while polling the connector's DataReadDone flag. Failures are
 * reported through DriverErrorReceived instead of exceptions.
 */
using System;
using System.Collections.Generic;
using EVTARIX.ProFramework.DeviceCommunication.Common;
using System.Threading;

namespace EVTARIX.ProFramework.DeviceCommunication.Communication
{
    public class GPIODriver : IDriver
    {
        UsbHid _connector;
        bool _isOpen;
        Dictionary<string, string> _settings = null;

        #region Destructor
        ~GPIODriver() 
        {
            this._connector = null;
        }
        #endregion
        #region Local methods
        private byte[] rxBuffer = new byte[65];
        private byte? ReadGPIOLines()
        {
            byte[] txBuffer = new byte[65];
            // Sends a 65-byte report with 0x11 in its first byte. After a 10 ms pause it takes
            // byte 2 of the connector's ReadBuffer as the result; null means the exchange timed
            // out.
            txBuffer[0] = 0x11;
            if (!sendAndReceive(txBuffer))
            {
                OnRaiseErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("Error Reading GPIO lines")));
                return null;
            }
            Thread.Sleep(10);
            return this._connector.ReadBuffer[2];
        }

        /// <summary>
        /// Sends one report and waits until the connector sets DataReadDone. A device that does not
        /// reply within about one second makes it return false.
        /// </summary>
        public bool sendAndReceive(byte[] inBuf)
        {
            this.rxBuffer = new byte[65];

            // Cleared before the exchange, so a completion left over from an earlier report does
            // not end the wait below.
            this._connector.DataReadDone = false;
            this._connector.ExchangeInputAndOutputReports(inBuf, 64, ref rxBuffer, 0);
            Thread.Sleep(10);

            int count = 0;

            while (!this._connector.DataReadDone)
            {
                count++;
                if (count > 500) return false;
                Thread.Sleep(2);
            }
            // Cleared again so the next caller starts from false.
            this._connector.DataReadDone = false;
            return true;
        }
        #endregion

        #region Events
        #region error arrived
        public event EventHandler<DataEventArgs<CommunicationError>> DriverErrorReceived;
        protected virtual void OnRaiseErrorReceived(DataEventArgs<CommunicationError> e)
        {
            if (DriverErrorReceived != null)
                DriverErrorReceived(this, e);
        }
        #endregion
        #region data arrived
        public event EventHandler<DataEventArgs<DriverData>> DriverDataReceived;
        protected virtual void OnRaiseDataReceived(DataEventArgs<DriverData> e)
        {
            if (DriverDataReceived != null)
                DriverDataReceived(this, e);
        }
        #endregion
        #region device scan completed
        public event EventHandler<DataEventArgs<DeviceScanResults>> DeviceScanCompleted;
        protected virtual void OnRaiseDeviceScanCompleted(DataEventArgs<DeviceScanResults> e)
        {
            if (DeviceScanCompleted != null)
                DeviceScanCompleted(this, e);
        }
        #endregion
        #endregion

        #region IDriver implementation
        #region Methods
        public void Init()
        {
            this._connector = new UsbHid();
            ScanForDevice();
        }

        public void ScanForDevice()
        {
            this._isOpen = this._connector.deviceIsAttached();
            OnRaiseDeviceScanCompleted(new DataEventArgs<DeviceScanResults>(new DeviceScanResults(_isOpen, "GPIO Device")));
        }

        public void Open()
        {
            this._isOpen = this._connector.deviceIsAttached();
        }

        public void Close()
        {
            this._isOpen = false;
        }

        /// <summary>
        /// Only drops the connector reference; after this, Read, Write, Open and ScanForDevice
        /// throw, while IsOpen returns false.
        /// </summary>
        public void Dispose()
        {
            this._connector = null;
        }

        /// <summary>
        /// Sends nothing and ignores parameters; it returns the connector's ReadBuffer as it
        /// stands.
        /// </summary>
        public byte[] Read(byte[] parameters)
        {
            return this._connector.ReadBuffer;

        }

        public void Write(byte[] data)
        {
            byte[] txBuffer = new byte[65];

            // A 65-byte array is sent as is. Shorter data fills the front of a zeroed report, and
            // data longer than 65 bytes makes the copy throw.
            if (txBuffer.Length == data.Length)
            {
                txBuffer = data;
            }
            else
            {
                for (int i = 0; i < data.Length; i++)
                {
                    txBuffer[i] = data[i];
                }
            }

            if (!sendAndReceive(txBuffer))
            {
                OnRaiseErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("Error during writing the data.")));
            }
        }
        #endregion

        #region Properties
        public long BytesToRead
        {
            get { throw new NotImplementedException(); }
        }

        public bool IsOpen
        {
            // Asks the connector each time instead of reading _isOpen, so Close does not change
            // the result.
            get 
            {
                if (this._connector == null) return false;
                return this._connector.deviceIsAttached(); 
            }
        }
        #endregion
        #region Settings
        public Dictionary<string, string> Settings
        {
            get
            {
                return this._settings;
            }
            set
            {
                this._settings = value;
            }
        }
        #endregion
        #endregion
    }

}
