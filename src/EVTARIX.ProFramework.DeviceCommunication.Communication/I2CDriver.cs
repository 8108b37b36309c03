/*
 * Drives an I2C device at one address through an xUSBProtocol bridge. Init reads the address from
 * the DeviceAddress setting, so Settings must be assigned first. It then creates the bridge and
 * scans for it, reporting the result through DeviceScanCompleted. Read and Write pass the first
 * byte of their argument to the bridge after the device address, and they report failures through
 * DriverErrorReceived rather than exceptions.
 */
using System;
using System.Collections.Generic;
using EVTARIX.ProFramework.DeviceCommunication.Common;

namespace EVTARIX.ProFramework.DeviceCommunication.Communication
{
    public class I2CDriver : IDriver
    {
        xUSBProtocol _connector;
        bool _isOpen;
        Dictionary<string, string> _settings = null;
        byte _deviceAddress;
        #region IDriver implementation
        #region Methods
        public void Init()
        {
            // Without the setting, Init raises an error and returns before the connector exists,
            // so ScanForDevice, Read and Write then throw.
            if (_settings == null || !_settings.ContainsKey("DeviceAddress"))
            {
                this.OnRaiseErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("Device address is not in the settings.")));
                return;
            }
            // byte.Parse takes decimal text in the range 0 to 255; other text throws out of Init.
            _deviceAddress = byte.Parse(_settings["DeviceAddress"]);
            _connector = new xUSBProtocol();
            this.ScanForDevice();
        }

        public void ScanForDevice()
        {
            // The bridge is reinitialised on every scan before its attachment is read.
            _connector.ReInitialize();
            _isOpen = _connector.IsBridgeAttached;
            OnRaiseDeviceScanCompleted(new DataEventArgs<DeviceScanResults>(new DeviceScanResults(_isOpen, "I2CDevice")));
        }

        public void Open()
        {
            // Refreshes _isOpen from the live bridge state; no connection is opened here.
            _isOpen = IsOpen;
        }

        public void Close()
        {
            _isOpen = false;
        }

        public void Dispose()
        {
            _connector = null;
        }

        public byte[] Read(byte[] parameters)
        {
            // parameters[1] is the number of bytes to read, and parameters[0] goes to i2cRead
            // after the address. For example, {0x10, 4} returns four bytes, or null on failure.
            byte[] valueToRead = new byte[Convert.ToByte(parameters[1])];
            xUSBProtocol.Status readStatus = _connector.i2cRead(_deviceAddress, parameters[0], valueToRead.Length, ref valueToRead);
            if (readStatus != xUSBProtocol.Status.success)
            {
                OnRaiseErrorReceived(new DataEventArgs<CommunicationError>(new CommunicationError("Error during reading the data.")));
                return null;
            }
            return valueToRead;
		}

		public void Write(byte[] data) 
		{
            // data[0] goes to i2cWrite after the address and the rest is the payload, so {0x10,
            // 0xAA, 0xBB} writes two bytes. Empty data throws here, since the array length would
            // be -1.
            byte[] valueToWrite = new byte[data.Length - 1];
            for (int i = 0; i < data.Length - 1; i++) 
			{
				valueToWrite[i] = data[i + 1];
			}
            xUSBProtocol.Status writeStatus = _connector.i2cWrite(_deviceAddress, data[0], valueToWrite.Length, valueToWrite);
            if (writeStatus != xUSBProtocol.Status.success)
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
            // Reports live bridge attachment rather than _isOpen, so Close does not make this
            // false. Without a connector (after Dispose or a failed Init) it is false.
            get { return _connector != null && _connector.IsBridgeAttached; }
        }
        #endregion
        #region Events
        #region device scan complete
		public event EventHandler<DataEventArgs<DeviceScanResults>> DeviceScanCompleted;
        protected virtual void OnRaiseDeviceScanCompleted(DataEventArgs<DeviceScanResults> e)
        {
            if (DeviceScanCompleted != null)
                DeviceScanCompleted(this, e);
        }
        #endregion
        #region driver data arrived
        public event EventHandler<DataEventArgs<DriverData>> DriverDataReceived;
        protected virtual void OnRaiseDataReceived(DataEventArgs<DriverData> e)
        {
            if (DriverDataReceived != null)
                DriverDataReceived(this, e);
        }
        #endregion
        #region driver error arrived
        public event EventHandler<DataEventArgs<CommunicationError>> DriverErrorReceived;
        protected virtual void OnRaiseErrorReceived(DataEventArgs<CommunicationError> e)
        {
            if (DriverErrorReceived != null)
                DriverErrorReceived(this, e);
        }
        #endregion
        #endregion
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
    }
}
