/*
 * Uses the same read and write scheme as the header-keyed collection, but keys each template by
 * its Name attribute. ReadXml runs until the reader's end, so it expects to own the rest of the
 * document. It turns any failure to add into an ApplicationException that names the template.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Xml;
using System.Xml.Schema;


namespace EVTARIX.ProFramework.DeviceCommunication.Common.Collections
{
    /// <summary>
    /// The NameDataFrameTemplateDictionary class.
    /// Use to store a collection of Templates indexed by Name
    /// </summary>
    [XmlRoot("FrameDictionary")]
    public class NameDataFrameTemplateDictionary : Dictionary<String, DataFrameTemplate>, IXmlSerializable
    {
        #region IXmlSerializable Members

        public XmlSchema GetSchema()
        {
            return null;
        }

        public void ReadXml(XmlReader reader)
        {
            String name;
            DataFrameTemplate frame;
            reader.MoveToContent();

            while (!reader.EOF)
            {
                if ((reader.NodeType == XmlNodeType.Element) && (reader.Name == "DataFrameTemplate"))
                {
                    name = reader.GetAttribute("Name");
                    // Built through the full constructor so ParameterDictionary is filled.
                    frame = new DataFrameTemplate(name,
                        Utils.ToByteArray(reader.GetAttribute("HexHeader")),
                        reader.GetAttribute("DataBitMask"),
                        reader.GetAttribute("Footer"));
                    try {
                        this.Add(name, frame);
                    }
                    catch (Exception ex)
                    {
                        // The original exception's text, such as the duplicate-key error for a
                        // second template named "Status", goes into the message rather than being
                        // kept as the inner exception.
                        throw new ApplicationException("ReadXml error. Frame cannot be added. " + 
                            name + " " + ex.ToString());
                    }
                }
                reader.Read();
            }
        }

        public void WriteXml(XmlWriter writer)
        {
            // One serializer serves every value. Each template is written as its own element, in
            // the order the keys are enumerated.
            XmlSerializer ser = new XmlSerializer(typeof(DataFrameTemplate));
            foreach (string Key in Keys)
            {
                DataFrameTemplate template = this[Key];
                ser.Serialize(writer, template);
            }
        }
        #endregion
    }
}
