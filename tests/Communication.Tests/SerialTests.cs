/*
 * Runs the serial port driver and IOProxy's COM mode against a socat process that echoes
 * everything written to a pseudo-terminal linked under the port's name. Fixed-name settings are
 * checked for writing, reading and each settings error. A PortName of Auto makes the driver scan
 * the captions listed in PNP_ENTITY_CAPTIONS. The scan settings use the same hex for request and
 * response, so the echo can answer.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Threading;
using EVTARIX.ProFramework.DeviceCommunication.Common;
using EVTARIX.ProFramework.DeviceCommunication.Common.Collections;
using EVTARIX.ProFramework.DeviceCommunication.Communication;
using Xunit;

namespace Communication.Tests
{
    /// <summary>
    /// The TLC59xxEVM board's stand-in: socat echoes on a pseudo-terminal linked as the port name
    /// in the current directory. Needs stubs/ptyshim.so in LD_PRELOAD for Mono's SerialPort.
    /// </summary>
    sealed class EchoBoard : IDisposable
    {
        /// <summary>
        /// cat echoes whatever arrives on the pty, and the process is killed on Dispose.
        /// </summary>
        readonly Process _socat;
        readonly string _link;

        public EchoBoard(string portName)
        {
            _link = Path.Combine(Environment.CurrentDirectory, portName);
            _socat = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + _link + " exec:cat") { UseShellExecute = false });
            // Waits up to 100 × 50 ms = 5 s for socat to create the link, then continues either
            // way.
            for (int i = 0; i < 100 && !File.Exists(_link); i++) Thread.Sleep(50);
        }

        public void Dispose()
        {
            _socat.Kill();
            _socat.WaitForExit();
            // Deleting the link lets a later board reuse the same name.
            File.Delete(_link);
        }
    }

    public class SerialTests
    {
        static Dictionary<string, string> FixedPort(string portName)
        {
            // The keys are spelt PortBoundRate and PortDataBits, as in the driver's error
            // messages.
            return new Dictionary<string, string> { { "PortName", portName }, { "PortBoundRate", "57600" }, { "PortDataBits", "8" } };
        }

        [Fact]
        public void SerialPortDriverWritesAndReadsAFixedPort()
        {
            using (new EchoBoard("COM5"))
            {
                var driver = new SerialPortDriver { Settings = FixedPort("COM5") };
                var errors = new List<string>();
                DeviceScanResults scan = null;
                driver.DriverErrorReceived += (s, e) => errors.Add(e.Value.ErrorMessage);
                driver.DeviceScanCompleted += (s, e) => scan = e.Value;
                // With a fixed name, Init reports the device found under that name, but the port
                // is opened only by the separate Open call.
                driver.Init();
                Assert.True(scan.isDeviceFound);
                Assert.Equal("COM5", scan.deviceName);
                driver.Open();
                Assert.Empty(errors);
                Assert.True(driver.IsOpen);
                driver.Write(new byte[] { 0x01, 0x02, 0x03 });
                // Gives socat time to echo before reading.
                Thread.Sleep(200);
                // Read(null) returns everything buffered and leaves BytesToRead at 0.
                Assert.Equal(new byte[] { 0x01, 0x02, 0x03 }, driver.Read(null));
                Assert.Equal(0, driver.BytesToRead);
                driver.Close();
                Assert.False(driver.IsOpen);
                driver.Dispose();
            }
        }

        [Fact]
        public void SerialPortDriverReportsEachSettingsMistake()
        {
            // Each case applies one mistake to valid settings and expects exactly that one
            // message. For Auto, a missing response key is reported before a missing request key.
            var cases = new Dictionary<string, Action<Dictionary<string, string>>>
            {
                { "The Port Name is not found in the settings.", s => s.Remove("PortName") },
                { "The Port Bound Rate is not found in the settings.", s => s.Remove("PortBoundRate") },
                { "The Port Bound Rate is not a number.", s => s["PortBoundRate"] = "fast" },
                { "The Port Data Bits value is not found in the settings.", s => s.Remove("PortDataBits") },
                { "The Port Data Bits is not a number.", s => s["PortDataBits"] = "eight" },
                { "Driver settings file does not contain ScanForDeviceResponce", s => s["PortName"] = "Auto" },
                { "Driver settings file does not contain ScanForDeviceRequest", s => { s["PortName"] = "Auto"; s["ScanForDeviceResponce"] = "A5"; } },
            };
            foreach (var mistake in cases)
            {
                Dictionary<string, string> settings = FixedPort("COM5");
                mistake.Value(settings);
                var driver = new SerialPortDriver { Settings = settings };
                var errors = new List<string>();
                driver.DriverErrorReceived += (s, e) => errors.Add(e.Value.ErrorMessage);
                driver.Init();
                Assert.Equal(new[] { mistake.Key }, errors);
            }
            // With no Settings at all, Init reports a null-settings error.
            var noSettings = new SerialPortDriver();
            string error = null;
            noSettings.DriverErrorReceived += (s, e) => error = e.Value.ErrorMessage;
            noSettings.Init();
            Assert.Equal("Serial port settings is null", error);
        }

        static DeviceScanResults Scan(string captions)
        {
            string file = Path.GetTempFileName();
            // The settings file uses the properties/add format that LoadXmlSettings reads.
            File.WriteAllText(file, "<properties><add key='PortName' value='Auto' /><add key='PortBoundRate' value='57600' /><add key='PortDataBits' value='8' />" +
                "<add key='ScanForDeviceRequest' value='A55A' /><add key='ScanForDeviceResponce' value='A55A' /></properties>");
            var driver = new SerialPortDriver { Settings = new Settings().LoadXmlSettings(file) };
            DeviceScanResults scan = null;
            // The event comes from the scan, so the test waits up to 5 seconds for it.
            var done = new ManualResetEvent(false);
            driver.DeviceScanCompleted += (s, e) => { scan = e.Value; done.Set(); };
            // ManagementObjectSearcher reads this caption list during the scan. It is cleared in
            // finally so that other tests see none.
            Environment.SetEnvironmentVariable("PNP_ENTITY_CAPTIONS", captions);
            try
            {
                driver.Init();
                driver.ScanForDevice();
                Assert.True(done.WaitOne(5000));
            }
            finally
            {
                Environment.SetEnvironmentVariable("PNP_ENTITY_CAPTIONS", null);
                driver.Dispose();
            }
            return scan;
        }

        [Fact]
        public void ScanFindsTheBoardByCaptionAndHandshake()
        {
            using (new EchoBoard("COM6"))
            {
                // The TLC59xxEVM caption names COM6, where the echo board listens, and the scan
                // reports that port name.
                DeviceScanResults found = Scan("Communications Port (COM1);TLC59xxEVM (COM6)");
                Assert.True(found.isDeviceFound);
                Assert.Equal("COM6", found.deviceName);
                // With only a COM1 caption, nothing is found and the name stays Auto.
                DeviceScanResults notFound = Scan("Communications Port (COM1)");
                Assert.False(notFound.isDeviceFound);
                Assert.Equal("Auto", notFound.deviceName);
            }
        }

        [Fact]
        public void IOProxyConnectsOverCOM()
        {
            // The echo board takes the port name that IOProxy uses for COM.
            using (new EchoBoard(IOProxy.COMPort.ToString()))
            {
                try
                {
                    Assert.True(IOProxy.Init(IOProxy.DriverType.COM, 0x48));
                    Assert.True(IOProxy.Connected);
                    var manager = (Manager)typeof(IOProxy).GetField("_manager", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
                    // The COM path uses 6-byte frames rather than the GPIO path's 65.
                    Assert.Equal(6, manager.FrameExtractor.FrameLength);
                    // A second Init closes the first manager and still ends connected.
                    Assert.True(IOProxy.Init(IOProxy.DriverType.COM, 0x48));
                    Assert.False(manager.IsConnectionOpen);
                    Assert.True(IOProxy.Connected);
                }
                finally
                {
                    // IOProxy is static, so the driver type is set back to I2C for the other
                    // tests. This setter also drops the COM manager.
                    IOProxy.DeviceDriver = IOProxy.DriverType.I2C;
                }
            }
        }
    }
}
