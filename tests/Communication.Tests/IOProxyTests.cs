using EVTARIX.ProFramework.DeviceCommunication.Communication;
using Xunit;

namespace Communication.Tests
{
    public class IOProxyTests
    {
        [Fact]
        public void InitI2CReadsAdapterFirmware()
        {
            Assert.True(IOProxy.Init(IOProxy.DriverType.I2C, 0x48));
            Assert.Equal("49.2.2", IOProxy.GetFirmwareVersion());
        }
    }
}
