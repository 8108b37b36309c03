/*
 * Loads and saves a set of frame templates keyed by the header hex text exactly as it appears in
 * the XML. ReadXml scans the rest of the reader for DataFrameTemplate elements and builds each one
 * through the full DataFrameTemplate constructor. WriteXml emits each value with an XmlSerializer,
 * which produces DataFrameTemplate elements carrying the attributes that ReadXml reads back.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Xml;
using System.Xml.Schema;


namespace EVTARIX.ProFramework.DeviceCommunication.Common.Collections
{
    /// <summary>
    /// The HeaderDataFrameTemplateDictionary class.
    /// Use to store a collection of Templates indexed by Hex Header
    /// </summary>
    [XmlRoot("FrameDictionary")]
    public class HeaderDataFrameTemplateDictionary : Dictionary<String, DataFrameTemplate>, IXmlSerializable
    {
        #region IXmlSerializable Members

        public XmlSchema GetSchema()
        {
            return null;
        }

        public void ReadXml(XmlReader reader)
        {
            DataFrameTemplate tempFrame;
            reader.MoveToContent();

            while (!reader.EOF)
            {
                if ((reader.NodeType == XmlNodeType.Element) && (reader.Name == "DataFrameTemplate"))
                {
                    string hexHeader = reader.GetAttribute("HexHeader");
                    tempFrame = new DataFrameTemplate(reader.GetAttribute("Name"),
                        Utils.ToByteArray(hexHeader),
                        reader.GetAttribute("DataBitMask"),
                        reader.GetAttribute("Footer"));
                    // The key is the attribute text unchanged, so "0A1F" and "0a1f" are different
                    // keys even though both give the header bytes {0x0A, 0x1F}. A repeated header
                    // makes Add throw.
                    this.Add(hexHeader, tempFrame);
                }
                reader.Read();
            }
        }

        public void WriteXml(XmlWriter writer)
        {
            XmlSerializer ser = new XmlSerializer(typeof(DataFrameTemplate));
            foreach (string Key in Keys)
            {
                DataFrameTemplate frame = this[Key];
                ser.Serialize(writer, frame);
            }
        }
        #endregion
    }
}
