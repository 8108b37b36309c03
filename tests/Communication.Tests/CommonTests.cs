/*
 * Checks the library's value formatting and conversions, the frame template model, and the XML
 * persistence built on them. Where a byte array stands for a number it is little-endian, while bit
 * strings are written most significant bit first. Templates are built in code, saved and loaded
 * through XMLFile, and also loaded from a literal FrameDictionary document into dictionaries keyed
 * by name and by hex header. The settings test also needs a value from the test assembly's app
 * settings.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using EVTARIX.ProFramework.DeviceCommunication.Common;
using EVTARIX.ProFramework.DeviceCommunication.Common.Collections;
using Xunit;

namespace Communication.Tests
{
    public class CommonTests
    {
        [Fact]
        public void CommandToStringShowsDecimalHexAndBinary()
        {
            // A byte prints once in each base, and Hex and Bin are padded to whole bytes. A bool
            // is the exception: it shows as the single bit 1.
            Assert.Equal("Set. speed=[Dec: 5 Hex:05 Bin:00000101]", new Command("Set", "speed", (byte)5).ToString());
            // The hex field lists the bytes in memory order, while Dec and Bin show the value. For
            // example, 0x1234 = 4660 is stored as 34 12, so Hex reads 3412, but Bin reads 0x1234
            // from its top bit.
            Assert.Equal("Set. v=[Dec: 4660 Hex:3412 Bin:0001001000110100]", new Command("Set", "v", (ushort)0x1234).ToString());
            Assert.Equal("Set. on=[Dec: 1 Hex:01 Bin:1]", new Command("Set", "on", true).ToString());
            // ParameterValue reads a string as bits, so "101" is 5. Each parameter is appended as
            // ". name=[...]" in dictionary order.
            var parameters = new Dictionary<string, ParameterValue> { { "a", new ParameterValue("101") }, { "b", new ParameterValue(new byte[] { 0xFF }) } };
            Assert.Equal("Run. a=[Dec: 5 Hex:05 Bin:00000101]. b=[Dec: 255 Hex:FF Bin:11111111]", new Command("Run", parameters).ToString());
            // With no parameters, only the command name is printed.
            Assert.Equal("Stop", new Command("Stop", null).ToString());
        }

        [Fact]
        public void UtilsConvertsBetweenTextAndBytes()
        {
            // Hex text and bytes round-trip. Empty text gives null rather than an empty array.
            Assert.Equal("0AFF", Utils.ToHexString(Utils.ToByteArray("0AFF")));
            Assert.Null(Utils.ToByteArray(""));
            Assert.Equal(0x05, Utils.ToByte("00000101"));
            // The bit text is read as one big-endian number and stored little-endian.
            // 0000000100000010 is 0x0102, giving 02 01, and the nine bits 100000000 are 0x100,
            // giving 00 01.
            Assert.Equal(new byte[] { 0x02, 0x01 }, Utils.FromBitStringToByteArray("0000000100000010"));
            Assert.Equal(new byte[] { 0x00, 0x01 }, Utils.FromBitStringToByteArray("100000000"));
            Assert.Equal(new byte[] { 0x01 }, Utils.FromBitStringToByteArray("1"));
            // The reverse form fills bytes in text order, starting from each byte's top bit. So
            // 0x01 0x02 stays in order, and a lone 1 becomes 0x80.
            Assert.Equal(new byte[] { 0x01, 0x02 }, Utils.FromBitStringToReverseByteArray("0000000100000010"));
            Assert.Equal(new byte[] { 0x80 }, Utils.FromBitStringToReverseByteArray("1"));
            Assert.Equal("00000101", Utils.ToBitString((byte)5));
            // A width keeps only the lowest bits: 5 is 00000101, and a width of three leaves 101.
            // The same holds for ushort and uint, and -1 prints all 32 bits set.
            Assert.Equal("101", Utils.ToBitString((byte)5, 3));
            Assert.Equal("0000000000000101", Utils.ToBitString((ushort)5));
            Assert.Equal("0101", Utils.ToBitString((ushort)5, 4));
            Assert.Equal(new string('1', 32), Utils.ToBitString(uint.MaxValue));
            Assert.Equal("11", Utils.ToBitString(3u, 2));
            Assert.Equal(new string('1', 32), Utils.ToBitString(-1));
            // Byte arrays print in array order, eight bits per byte. A width of 9 keeps the last
            // nine bits.
            Assert.Equal("0000000111111111", Utils.ToBitString(new byte[] { 0x01, 0xFF }));
            Assert.Equal("111111111", Utils.ToBitString(new byte[] { 0x01, 0xFF }, 9));
            Assert.Equal("5", Utils.ToDecString(new byte[] { 0x05 }));
            // Decimal text treats the bytes as little-endian, so 34 12 is 0x1234 = 4660. The
            // nine-byte case is 2^64, which is past ulong, so the conversion is not limited to 64
            // bits.
            Assert.Equal("4660", Utils.ToDecString(new byte[] { 0x34, 0x12 }));
            Assert.Equal("255", Utils.ToDecString(new byte[] { 0xFF }));
            Assert.Equal("18446744073709551616", Utils.ToDecString(new byte[] { 0, 0, 0, 0, 0, 0, 0, 0, 1 }));
            Assert.True(Utils.AreEqual(new byte[] { 1, 2 }, new byte[] { 1, 2 }));
            Assert.False(Utils.AreEqual(new byte[] { 1, 2 }, new byte[] { 1, 3 }));
            // Arrays of different lengths are unequal even when the shorter one is a prefix of the
            // longer.
            Assert.False(Utils.AreEqual(new byte[] { 1 }, new byte[] { 1, 2 }));
            // Index 1 selects the second 16-bit word, bytes 2 and 3, read little-endian as 0x1234.
            Assert.Equal(0x1234, Utils.RetriveWord(new byte[] { 0, 0, 0x34, 0x12 }, 1));
            // Leading zeros are accepted, and any non-digit fails.
            Assert.True(Utils.IsNumber("0123"));
            Assert.False(Utils.IsNumber("12a"));
        }

        [Fact]
        public void ParameterValuePadsBitTextToWholeBytes()
        {
            // Ten bits are left-padded to 16, and the value 0x0201 is stored little-endian as 01
            // 02.
            var value = new ParameterValue("1000000001");
            Assert.Equal("0000001000000001", value.BitStringValue);
            Assert.Equal(new byte[] { 0x01, 0x02 }, value.ByteArrayValue);
        }

        [Fact]
        public void FrameTemplateParsesMaskAndSurvivesXml()
        {
            var template = new DataFrameTemplate("Set", new byte[] { 0xA1 }, "a:4|b:12|8", "0D0A");
            // The asserted 16 is the sum of the named field widths, a (4) plus b (12). The
            // nameless 8-bit field counts toward neither the length nor the keys.
            Assert.Equal(16, template.DataLength);
            Assert.Equal(new[] { "a", "b" }, template.ParameterDictionary.Keys);
            Assert.Equal("Name: Set; HexHeader: A1; DataBitMask: a:4|b:12|8; Footer: 0D0A", template.ToString());
            // An Auto width makes the length unknown, which is reported as -1.
            Assert.Equal(-1, new DataFrameTemplate("Auto", null, "a:Auto", "").DataLength);
            // Templates that differ only in header are unequal. Comparing with another type
            // returns false rather than throwing.
            Assert.False(template.Equals(new DataFrameTemplate("Set", new byte[] { 0xA2 }, "a:4|b:12|8", "0D0A")));
            Assert.False(template.Equals("Set"));

            string file = Path.GetTempFileName();
            new XMLFile<DataFrameTemplate>().Save(template, file);
            // Loading back gives an equal template with its DataLength restored, so the mask
            // survives the XML round trip.
            DataFrameTemplate loaded = new XMLFile<DataFrameTemplate>().Load(file);
            Assert.True(template.Equals(loaded));
            Assert.Equal(16, loaded.DataLength);

            var listSerializer = new XmlSerializer(typeof(List<DataFrameTemplate>));
            var writer = new StringWriter();
            // Templates also serialize as list elements with the plain XmlSerializer, and both
            // order and lengths survive.
            listSerializer.Serialize(writer, new List<DataFrameTemplate> { template, new DataFrameTemplate("Get", new byte[] { 0xB2 }, "v:8", "") });
            var templates = (List<DataFrameTemplate>)listSerializer.Deserialize(new StringReader(writer.ToString()));
            Assert.Equal(new[] { "Set", "Get" }, templates.ConvertAll(t => t.Name));
            Assert.Equal(8, templates[1].DataLength);
        }

        /// <summary>
        /// Templates are attributes on DataFrameTemplate elements under a FrameDictionary root.
        /// HexHeader is hex text, and that text is the key in the header dictionary.
        /// </summary>
        const string TemplateFile = @"<FrameDictionary>
  <DataFrameTemplate Name=""Ping"" HexHeader=""01"" DataBitMask=""Ignore:8"" Footer="""" />
  <DataFrameTemplate Name=""Pong"" HexHeader=""81"" DataBitMask=""v:16"" Footer=""0D0A"" />
</FrameDictionary>";

        [Fact]
        public void TemplateDictionariesLoadByNameAndHeaderAndSaveBack()
        {
            string file = Path.GetTempFileName();
            File.WriteAllText(file, TemplateFile);
            // The same file loads both as a dictionary keyed by Name and as one keyed by
            // HexHeader.
            NameDataFrameTemplateDictionary byName = new XMLFile<NameDataFrameTemplateDictionary>().Load(file);
            HeaderDataFrameTemplateDictionary byHeader = new XMLFile<HeaderDataFrameTemplateDictionary>().Load(file);
            Assert.Equal(16, byName["Pong"].DataLength);
            Assert.Equal("Pong", byHeader["81"].Name);

            // Saving the name dictionary writes a file that the header dictionary can read back
            // with equal templates.
            new XMLFile<NameDataFrameTemplateDictionary>().Save(byName, file);
            HeaderDataFrameTemplateDictionary reloaded = new XMLFile<HeaderDataFrameTemplateDictionary>().Load(file);
            Assert.True(byHeader["01"].Equals(reloaded["01"]));
            Assert.True(byHeader["81"].Equals(reloaded["81"]));

            // Renaming Pong to Ping gives two templates with one name, and the name dictionary
            // refuses to load that file with an ApplicationException.
            File.WriteAllText(file, TemplateFile.Replace("\"Pong\"", "\"Ping\""));
            Assert.Throws<ApplicationException>(() => new XMLFile<NameDataFrameTemplateDictionary>().Load(file));
        }

        [Fact]
        public void SerializableDictionaryRoundTrips()
        {
            var serializer = new XmlSerializer(typeof(SerializableDictionary<string, int>));
            // Both a filled and an empty dictionary must survive. The empty one checks that an
            // element with no entries reads back correctly.
            foreach (var dictionary in new[] { new SerializableDictionary<string, int> { { "one", 1 }, { "two", 2 } }, new SerializableDictionary<string, int>() })
            {
                var writer = new StringWriter();
                serializer.Serialize(writer, dictionary);
                var loaded = (SerializableDictionary<string, int>)serializer.Deserialize(new StringReader(writer.ToString()));
                Assert.Equal(dictionary, loaded);
            }
        }

        [Fact]
        public void SettingsSaveLoadAndAppSetting()
        {
            var settings = new Settings();
            string file = Path.GetTempFileName();
            settings.SaveXmlSettings(new XmlSettingsDictionary<string, string> { { "PortName", "COM3" }, { "PortBoundRate", "57600" } }, file);
            Dictionary<string, string> loaded = settings.LoadXmlSettings(file);
            Assert.Equal("COM3", loaded["PortName"]);
            Assert.Equal("57600", loaded["PortBoundRate"]);
            // A missing file raises ApplicationException rather than returning an empty
            // dictionary.
            Assert.Throws<ApplicationException>(() => settings.LoadXmlSettings(file + ".missing"));
            // TestKey must be present in the test assembly's app settings, and unknown keys give
            // null.
            Assert.Equal("TestValue", settings.GetAppSetting("TestKey"));
            Assert.Null(settings.GetAppSetting("NoSuchKey"));
        }
    }
}
