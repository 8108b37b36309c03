/*
 * Drives the frame extractor, the manager, and the GPIO and I2C drivers end to end against the USB
 * HID adapter the tests use. Templates are written to temporary FrameDictionary files. The
 * extractor packs commands into header, data bits and footer, and cuts received byte lists back
 * into commands. The manager joins a driver to an extractor and raises scan, executing and error
 * events. Failures are expected as error events carrying fixed messages, not as exceptions.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using EVTARIX.ProFramework.DeviceCommunication;
using EVTARIX.ProFramework.DeviceCommunication.Common;
using EVTARIX.ProFramework.DeviceCommunication.Communication;
using Xunit;

namespace Communication.Tests
{
    public class CommunicationTests
    {
        /// <summary>
        /// Init must run after FrameTemplateFileName and FrameLength are set, since it loads the
        /// templates. FrameLength covers the whole frame, header and footer included.
        /// </summary>
        static FrameExtractor Extractor(string templates, int frameLength)
        {
            string file = Path.GetTempFileName();
            File.WriteAllText(file, "<FrameDictionary>" + templates + "</FrameDictionary>");
            var extractor = new FrameExtractor { FrameTemplateFileName = file, FrameLength = frameLength };
            extractor.Init();
            return extractor;
        }

        [Fact]
        public void FrameExtractorPacksCommandsAndDecodesFrames()
        {
            // A Set frame is 1 header byte, 2 data bytes and a 2-byte footer, which matches the
            // frame length of 5.
            FrameExtractor extractor = Extractor(
                "<DataFrameTemplate Name='Set' HexHeader='A1' DataBitMask='x:4|y:Auto|Ignore:4' Footer='0D0A' />" +
                "<DataFrameTemplate Name='Reply' HexHeader='B2' DataBitMask='v:12|w:4' Footer='0D0A' />", 5);
            var errors = new List<string>();
            var received = new List<Command>();
            extractor.FrameExtractorErrorReceived += (s, e) => errors.Add(e.Value.ErrorMessage);
            extractor.CommandReceived += (s, e) => received.Add(e.Value);

            var set = new Command("Set", new Dictionary<string, ParameterValue> { { "x", new ParameterValue((byte)0x35) }, { "y", new ParameterValue("1010101") } });
            // Trace: x takes the low 4 bits of 0x35, giving 0101. y's Auto width uses the 7-bit
            // text padded to 01010101, and Ignore adds 0000. The resulting 0101010101010000 is 55
            // 50, followed by the footer 0D 0A.
            Assert.Equal(new byte[] { 0xA1, 0x55, 0x50, 0x0D, 0x0A }, extractor.ConvertToRawData(set));

            // Two whole Reply frames, separated by a stray 0xFF, then the start of a third frame.
            var stream = new List<byte> { 0xB2, 0x12, 0x34, 0x0D, 0x0A, 0xFF, 0xB2, 0xAB, 0xCD, 0x0D, 0x0A, 0xB2, 0x01 };
            extractor.CheckFrameStream(stream);
            Assert.Equal(2, received.Count);
            Assert.Equal("Reply", received[0].Name);
            // The 12-bit v is the first 12 bits of 12 34, which is 0x123, stored little-endian as
            // 23 01. w is the last nibble, 4.
            Assert.Equal(new byte[] { 0x23, 0x01 }, received[0].ParameterDictionary["v"].ByteArrayValue);
            Assert.Equal(new byte[] { 0x04 }, received[0].ParameterDictionary["w"].ByteArrayValue);
            // The second frame gives v = 0xABC = 2748.
            Assert.Equal("2748", Utils.ToDecString(received[1].ParameterDictionary["v"].ByteArrayValue));
            // The stray byte raises exactly one error. Consumed bytes are removed from the
            // caller's list, so the unfinished B2 01 stays there for more data.
            Assert.Single(errors);
            Assert.Equal(new List<byte> { 0xB2, 0x01 }, stream);

            // An unknown command name yields null and an error event instead of an exception.
            Assert.Null(extractor.ConvertToRawData(new Command("Nope", "x", (byte)1)));
            Assert.Equal(2, errors.Count);
            Assert.StartsWith("Command does not exists", errors[1]);
        }

        static Manager GpioManager(string templateFile)
        {
            // A frame length of 65 matches the 65-byte reports the GPIO driver writes.
            var manager = new Manager { Driver = new GPIODriver(), FrameExtractor = new FrameExtractor { FrameTemplateFileName = templateFile, FrameLength = 65 } };
            return manager;
        }

        [Fact]
        public void ManagerExecutesCommandsThroughDriverAndExtractor()
        {
            // I2CFrameSettings.xml is read from the test's working directory.
            Manager manager = GpioManager("I2CFrameSettings.xml");
            var events = new List<string>();
            manager.DeviceScanCompleted += (s, e) => events.Add("scan " + e.Value.isDeviceFound);
            manager.CommandExecuting += (s, e) => events.Add("executing " + e.Value.Name);
            // Init already scans for the device, which is why the scan event comes before the
            // first executing event.
            manager.Init();
            manager.OpenConnection();
            Assert.True(manager.IsConnectionOpen);

            // ExecuteSync returns the command decoded from the reply frame.
            Command reply = manager.ExecuteSync(new Command("RequestGPIOFirmwareVersion", "Ignore", (byte)0));
            Assert.Equal("GetVersionResult", reply.Name);
            Assert.Equal(new[] { "scan True", "executing RequestGPIOFirmwareVersion" }, events);

            manager.Execute(new Command("RequestGPIOFirmwareVersion", "Ignore", (byte)0));
            // Report byte 0 is 0x00 for Execute as well.
            Assert.Equal(0x00, UsbHid.LastReport[0]);
            manager.ScanForDevice();
            Assert.Equal("scan True", events[events.Count - 1]);
            manager.Dispose();
            Assert.False(manager.IsConnectionOpen);
        }

        [Fact]
        public void ManagerRelaysExtractorErrors()
        {
            string file = Path.GetTempFileName();
            // Only Reset is loaded, so the reply frame can be matched to no template.
            File.WriteAllText(file, "<FrameDictionary><DataFrameTemplate Name='Reset' HexHeader='01' DataBitMask='Ignore:8' Footer='' /></FrameDictionary>");
            Manager manager = GpioManager(file);
            var errors = new List<string>();
            manager.ErrorReceived += (s, e) => errors.Add(e.Value.ErrorMessage);
            manager.Init();
            // The failed match ends the synchronous call with null, and the error is raised
            // through the manager's ErrorReceived.
            Assert.Null(manager.ExecuteSync(new Command("Reset", "Ignore", (byte)0)));
            Assert.Equal(new[] { "Cannot associate recived data with any command." }, errors);
        }

        [Fact]
        public void GPIODriverExchangesReports()
        {
            var driver = new GPIODriver();
            DeviceScanResults scan = null;
            driver.DeviceScanCompleted += (s, e) => scan = e.Value;
            // For this driver, Init both scans for and opens the device.
            driver.Init();
            Assert.True(scan.isDeviceFound);
            Assert.Equal("GPIO Device", scan.deviceName);
            Assert.True(driver.IsOpen);
            driver.Write(new byte[] { 0x11 });
            Assert.Equal(65, UsbHid.LastReport.Length);
            // The reply's first byte is the written byte with bit 7 set, so 0x11 gives 0x91.
            Assert.Equal(0x91, driver.Read(null)[0]);

            var errors = new List<string>();
            driver.DriverErrorReceived += (s, e) => errors.Add(e.Value.ErrorMessage);
            // Attached is shared static state, so it is restored in finally for the tests that
            // follow.
            UsbHid.Attached = false;
            try
            {
                // The write runs on a task with a 5-second limit, so a call that does not return
                // fails the test instead of hanging it. The failure must arrive as an error event.
                Assert.True(Task.Run(() => driver.Write(new byte[] { 0x11 })).Wait(5000));
            }
            finally
            {
                UsbHid.Attached = true;
            }
            Assert.Equal(new[] { "Error during writing the data." }, errors);
            driver.Dispose();
            Assert.False(driver.IsOpen);
        }

        [Fact]
        public void I2CDriverWritesAndReadsRegisters()
        {
            // The address is decimal text: 72 is 0x48.
            var driver = new I2CDriver { Settings = new Dictionary<string, string> { { "DeviceAddress", "72" } } };
            DeviceScanResults scan = null;
            driver.DeviceScanCompleted += (s, e) => scan = e.Value;
            driver.Init();
            Assert.True(scan.isDeviceFound);
            Assert.True(driver.IsOpen);
            // The first written byte is the register and the rest is its data. A read passes the
            // register and a byte count.
            driver.Write(new byte[] { 0x05, 0xAA, 0xBB });
            Assert.Equal(new byte[] { 0xAA, 0xBB }, driver.Read(new byte[] { 0x05, 2 }));
        }

        [Fact]
        public void I2CDriverWithoutAddressOrValidLengthRaisesErrors()
        {
            var errors = new List<string>();
            var driver = new I2CDriver { Settings = new Dictionary<string, string>() };
            driver.DriverErrorReceived += (s, e) => errors.Add(e.Value.ErrorMessage);
            // Without DeviceAddress, Init reports one error and leaves the driver closed.
            driver.Init();
            Assert.Equal(new[] { "Device address is not in the settings." }, errors);
            Assert.False(driver.IsOpen);

            driver.Settings.Add("DeviceAddress", "72");
            driver.Init();
            // A count of 62 is refused with null and an error. A write holding only a register
            // byte also reports an error.
            Assert.Null(driver.Read(new byte[] { 0x05, 62 }));
            driver.Write(new byte[] { 0x05 });
            Assert.Equal(new[] { "Device address is not in the settings.", "Error during reading the data.", "Error during writing the data." }, errors);
        }
    }
}
