/*
 * Exercises the static IOProxy over the I2C driver at address 0x48: connection state, firmware
 * version, register and GPIO access, and USB commands. xUnit builds a new instance per test, so
 * the constructor reinitialises the proxy each time and every test starts connected. Expected
 * bytes are read back from UsbHid.LastReport. The private _manager field is read by reflection to
 * see when a setter drops the connection.
 */
using System;
using System.Reflection;
using EVTARIX.ProFramework.DeviceCommunication;
using EVTARIX.ProFramework.DeviceCommunication.Communication;
using Xunit;

// IOProxy is static and the UsbHid stand-in is one shared adapter: tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Communication.Tests
{
    public class IOProxyTests
    {
        public IOProxyTests()
        {
            // Setting the version before Init keeps every test on v49_2_2, whatever an earlier
            // test assigned.
            IOProxy.FirmwareVersion = IOProxy.FirwareVersions.v49_2_2;
            Assert.True(IOProxy.Init(IOProxy.DriverType.I2C, 0x48));
        }

        static object Manager()
        {
            // Null here means the proxy currently holds no manager.
            return typeof(IOProxy).GetField("_manager", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
        }

        [Fact]
        public void InitConnectsAndSettersDropTheConnection()
        {
            Assert.True(IOProxy.InitComplete);
            Assert.True(IOProxy.Connected);
            // The address prints as hex by default, and as decimal (72) when asked.
            Assert.Equal("0x48", IOProxy.PrintDeviceAddress());
            Assert.Equal("72", IOProxy.PrintDeviceAddress(true));
            // Assigning the address discards the manager, even when the value is unchanged.
            IOProxy.DeviceAddress = 0x48;
            Assert.Null(Manager());
            // Reading Connected reconnects, which builds a manager again.
            Assert.True(IOProxy.Connected);
            Assert.NotNull(Manager());
            IOProxy.COMBaudRate = 57600;
            Assert.Null(Manager());
            // None of these three setters may leave a manager, but only the state after all three
            // is checked.
            IOProxy.COMDataBits = 8;
            IOProxy.DeviceDriver = IOProxy.DriverType.I2C;
            IOProxy.FirmwareVersion = IOProxy.FirwareVersions.v49_2_2;
            Assert.Null(Manager());
        }

        [Fact]
        public void FirmwareVersionIsReadAndAMatchingVersionPasses()
        {
            // The adapter reports 49.2.2, matching the version set in the constructor.
            // UpdateFirmware with that same version returns true.
            Assert.Equal("49.2.2", IOProxy.GetFirmwareVersion());
            Assert.True(IOProxy.UpdateFirmware(IOProxy.FirwareVersions.v49_2_2));
        }

        [Fact]
        public void WriteThenReadRegisters()
        {
            IOProxy.Write(0x30, new byte[] { 1, 2, 3 });
            // Report bytes 1 to 6 are 0x90, the register 0x30, the count 3 and the data; byte 0 is
            // skipped.
            Assert.Equal(new byte[] { 0x90, 0x30, 3, 1, 2, 3 }, new ArraySegment<byte>(UsbHid.LastReport, 1, 6));
            Assert.Equal(new byte[] { 1, 2, 3 }, IOProxy.Read(0x30, 3));
        }

        [Fact]
        public void GpioWritesReadsAndRegister()
        {
            // After Init, every GPIO bit reads 1.
            Assert.Equal((byte)0xFF, IOProxy.ReadGPIORegister());
            // Writing 0 to the pins in mask 0x0F clears them, so 0xFF becomes 0xF0. Reading
            // through mask 0x3C then gives 0xF0 & 0x3C = 0x30.
            IOProxy.WriteGPIO(0x0F, 0x00);
            Assert.Equal(0x30, IOProxy.ReadGPIO(0x3C));
            Assert.Equal((byte)0xF0, IOProxy.ReadGPIORegister());
            // InitGPIORegister restores 0xFF.
            IOProxy.InitGPIORegister();
            Assert.Equal((byte)0xFF, IOProxy.ReadGPIORegister());
        }

        static IOProxy.USBStatus Execute(IOProxy.USBCommand cmd)
        {
            // The status starts as a failure, so the check can only pass if the call writes
            // Success back.
            IOProxy.USBStatus status = IOProxy.USBStatus.General_Failure;
            bool succeeded = IOProxy.ExecuteUSBCommand(ref cmd, ref status);
            // The boolean result must agree with the status in both directions.
            Assert.Equal(status == IOProxy.USBStatus.Success, succeeded);
            return status;
        }

        [Fact]
        public void ExecuteUSBCommandReachesTheAdapter()
        {
            // WriteReg takes the register in parm1 and the value in parm2. ReadReg returns the
            // value in parm2 of the command passed by ref.
            var write = new IOProxy.USBCommand(IOProxy.USBCommands.WriteReg) { parm1 = 0x40, parm2 = 0x5A };
            Assert.Equal(IOProxy.USBStatus.Success, Execute(write));
            var read = new IOProxy.USBCommand(IOProxy.USBCommands.ReadReg) { parm1 = 0x40 };
            Assert.Equal(IOProxy.USBStatus.Success, Execute(read));
            Assert.Equal(0x5A, read.parm2);

            // Here GenericWrite data is address 0x48, register 0x50 and two bytes, and GenericRead
            // returns those two bytes in data.
            var genericWrite = new IOProxy.USBCommand(IOProxy.USBCommands.GenericWrite) { data = new byte[] { 0x48, 0x50, 0xC1, 0xC2 } };
            Assert.Equal(IOProxy.USBStatus.Success, Execute(genericWrite));
            var genericRead = new IOProxy.USBCommand(IOProxy.USBCommands.GenericRead) { parm1 = 0x48, parm2 = 2, parm3 = 2, data = new byte[] { 0x50, 0 } };
            Assert.Equal(IOProxy.USBStatus.Success, Execute(genericRead));
            Assert.Equal(new byte[] { 0xC1, 0xC2 }, genericRead.data);
            // Address 0 is rejected with Invalid_Address.
            genericRead.parm1 = 0;
            Assert.Equal(IOProxy.USBStatus.Invalid_Address, Execute(genericRead));

            // The second constructor argument sizes data. The reply sets bit 7 of the first byte,
            // turning 0x02 into 0x82.
            var access = new IOProxy.USBCommand(IOProxy.USBCommands.GeneralAccess, 8);
            access.data[0] = 0x02;
            Assert.Equal(IOProxy.USBStatus.Success, Execute(access));
            Assert.Equal(new byte[] { 0x82, 0 }, new ArraySegment<byte>(access.data, 0, 2));

            var easyScale = new IOProxy.USBCommand(IOProxy.USBCommands.EasyScaleWrite) { data = new byte[] { 0x72, 3, 0x15, 2, 1, 1 } };
            Assert.Equal(IOProxy.USBStatus.Success, Execute(easyScale));
            Assert.Equal(new byte[] { 0x02, 47 }, new ArraySegment<byte>(UsbHid.LastReport, 0, 2));

            // Each of these commands answers with bit 7 set in its first data byte.
            foreach (var cmd in new[] { IOProxy.USBCommands.SPIWrite, IOProxy.USBCommands.SPIRead, IOProxy.USBCommands.ADS7870Convert })
            {
                var spi = new IOProxy.USBCommand(cmd, 8);
                spi.data[0] = 0x03;
                Assert.Equal(IOProxy.USBStatus.Success, Execute(spi));
                Assert.Equal(0x83, spi.data[0]);
            }

            UsbHid.Attached = false;
            try
            {
                // A detached adapter gives Device_Not_Found and a false result.
                Assert.Equal(IOProxy.USBStatus.Device_Not_Found, Execute(write));
            }
            finally
            {
                UsbHid.Attached = true;
            }
        }

        [Fact]
        public void GeneralAccessRejectsLengthsPastTheBuffer()
        {
            // Each malformed GeneralAccess request throws a plain Exception whose message names
            // the problem. Assert.Throws requires exactly that type, not a subclass.
            var tooLongWrite = new IOProxy.USBCommand(IOProxy.USBCommands.GeneralAccess) { data = new byte[] { 0x10, 0, 5, 0 } };
            Assert.Contains("Write length is too long", Assert.Throws<Exception>(() => Execute(tooLongWrite)).Message);
            var tooManyReads = new IOProxy.USBCommand(IOProxy.USBCommands.GeneralAccess) { data = new byte[] { 0x24, 63 } };
            Assert.Contains("read count is too large", Assert.Throws<Exception>(() => Execute(tooManyReads)).Message);
            // A 70-byte buffer with 0x31 first and 62 in byte 2 must be refused as placed too far
            // away.
            var farAddress = new IOProxy.USBCommand(IOProxy.USBCommands.GeneralAccess, 70);
            farAddress.data[0] = 0x31;
            farAddress.data[2] = 62;
            Assert.Contains("placed too far away", Assert.Throws<Exception>(() => Execute(farAddress)).Message);
        }
    }
}
