using System;
using System.Xml.Serialization;
using System.Xml;
using System.Xml.Schema;
using System.Collections.Generic;

namespace EVTARIX.ProFramework.DeviceCommunication.Common
{
    /// <summary>
    /// The DataFrameTemplate class. 
    /// </summary>
    [Serializable()]
    public class DataFrameTemplate : IXmlSerializable
	{
		/// <summary>
		/// Template Name.
		/// </summary>
		public String Name { get; set; }
		/// <summary>
		/// Template Hex Header.
		/// </summary>
		public Byte[] HexHeader { get; set; }
		/// <summary>
		/// Template Data Bit Mask (only size is used).
		/// </summary>
		public String DataBitMask { get; set; }
		/// <summary>
		/// Template Footer String.
		/// </summary>
		public String Footer { get; set; }
		/// <summary>
		/// Collection of Template Parameters size = Field Name
		/// </summary>
		public Dictionary<string, string> ParameterDictionary { get; private set; }

        /// <summary>
        /// Gets DataLength of this Template. Value -1 is returned i fnot accurate
        /// </summary>
        /// <value>The length of the data.</value>
        public int DataLength
        {
            get
            {
                // Sums the declared field sizes, e.g. "a:4|b:12" gives 16.
                int sum = 0;
                foreach (String key in ParameterDictionary.Keys)
                {
                    int len;
                    if (int.TryParse(this.ParameterDictionary[key], out len))
                        sum += len;
                    else
                        return(-1);
                }
                return (sum);
            }
        }


		/// <summary>
		/// Initializes a new instance of the DataFrameTemplate class.
		/// </summary>
		public DataFrameTemplate()
        {
        }

		/// <summary>
		/// Initializes a new instance of the DataFrameTemplate class.
		/// </summary>
		/// <param name="name">Name of this template.</param>
		/// <param name="hexHeader">Hex Header.</param>
		/// <param name="dataBitMask">Data Bit Mask.</param>
		/// <param name="Footer">Footer.</param>
        public DataFrameTemplate(string name, byte[] hexHeader, string dataBitMask, string Footer)
        {
            Name = name;
            // The header array is stored by reference, not copied.
            HexHeader = hexHeader;
            DataBitMask = dataBitMask;
            this.Footer = Footer;
			ParameterDictionary = new Dictionary<string, string>();
            // Throws when dataBitMask is null, which happens when the XML lacks a DataBitMask
            // attribute.
            if (dataBitMask.Trim().Length > 0) {
				string[] splitString;
				string[] parameterDescription;
				// Split runs on the property just set, so the mask is read as "name:size" segments
				// separated by '|'.
				splitString = DataBitMask.Split('|');
				foreach (String parameterString in splitString) {
					// Purely numeric segments, and empty ones because the pattern allows zero
					// digits, are skipped as unnamed filler. A named segment with no ':' throws
					// IndexOutOfRangeException.
					if (!Utils.IsNumber(parameterString)){
						parameterDescription = parameterString.Split(':');
						// The first occurrence of a field name wins; later duplicates are ignored.
						if (!ParameterDictionary.ContainsKey(parameterDescription[0])){
							ParameterDictionary.Add(parameterDescription[0], parameterDescription[1]);
						}
					}
				}
            }
        }


		/// <summary>
		/// Outputs a string representation of the DataFrameTemplate.
		/// </summary>
		/// <returns>Returns String representing object.</returns>
		public override string ToString(){
			return("Name: "+ Name +
				"; HexHeader: " + Utils.ToHexString(this.HexHeader) +
				"; DataBitMask: " + this.DataBitMask +
				"; Footer: "+ Footer
				);
		}

		/// <summary>
		/// Determines if DataFrameTemplate is Equal to Object.
		/// </summary>
		public override bool Equals(Object obj){
			if (! (obj is DataFrameTemplate)){
				return (false);
			}

			DataFrameTemplate o = (DataFrameTemplate)obj;
			if (this.Name != o.Name){
				return(false);
			}
			if (this.DataBitMask != o.DataBitMask){
				return (false);
			}
			// AreEqual throws if either header is null.
			if (! Utils.AreEqual(this.HexHeader, o.HexHeader)){
				return (false);
			}
			if (this.Footer != o.Footer){
				return (false);
			}
			return(true);
		}
		/// <summary>
		/// Gets XmlSchema.
		/// </summary>
		/// <returns>Returns null.</returns>
		public System.Xml.Schema.XmlSchema GetSchema(){
			return null;
		}

		/// <summary>
		/// Reads the Xml.
		/// </summary>
		public void ReadXml(System.Xml.XmlReader reader) {
            reader.MoveToContent();
            while (!reader.EOF) {
                // ParameterDictionary is filled from the mask as the constructor fills it.
                if ((reader.NodeType == XmlNodeType.Element) && (reader.Name == "DataFrameTemplate")) {
                    Name = reader.GetAttribute("Name");
                    HexHeader = Utils.ToByteArray(reader.GetAttribute("HexHeader"));
                    DataBitMask = reader.GetAttribute("DataBitMask");
                    Footer = reader.GetAttribute("Footer");
                    ParameterDictionary = new DataFrameTemplate(Name, HexHeader, DataBitMask, Footer).ParameterDictionary;
                    // Only this template's own element is consumed; what follows it stays for the
                    // caller, so several templates in one document each keep their values.
                    reader.Skip();
                    break;
                }
                reader.Read();
            }
		}

		/// <summary>
		/// Writes the Xml.
		/// </summary>
		public void WriteXml(System.Xml.XmlWriter writer) {
			// Null properties are omitted, so ReadXml later reads null for the missing attribute.
			if (Name != null) {
				writer.WriteAttributeString("Name",Name);
			}
			if (HexHeader != null) {
				writer.WriteAttributeString("HexHeader", Utils.ToHexString(HexHeader));
			}
			if (DataBitMask != null) {
				writer.WriteAttributeString("DataBitMask", DataBitMask);
			}
			if (Footer != null){
				writer.WriteAttributeString("Footer", Footer);
			}
		}

    }
}
