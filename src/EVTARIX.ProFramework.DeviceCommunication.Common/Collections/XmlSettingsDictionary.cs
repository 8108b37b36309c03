using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Xml;
using System.Xml.Schema;

namespace EVTARIX.ProFramework.DeviceCommunication.Common.Collections
{
	/// <summary>
	/// The XmlSettingsDictionary class. 
	/// Used by the Settings feature
	/// </summary>
	/// <typeparam name="TKey">Type of the Key.</typeparam>
	/// <typeparam name="TVal">Type of the Val.</typeparam>
	[XmlRoot("properties")]
	public class XmlSettingsDictionary<TKey,TVal> : Dictionary<TKey,TVal>, IXmlSerializable {

		#region IXmlSerializable Members

		public XmlSchema GetSchema() {
			return null;
		}

		/// <summary>
		/// Reads the XML.
		/// </summary>
		/// <param name="reader">Exact XmlReader to read with. It assumes that the reader is already on the element you want to read.</param>
		public void ReadXml(XmlReader reader) {
			XmlSerializer xmlSettings = new XmlSerializer(typeof(XmlKeyValue<TKey, TVal>));
			reader.MoveToContent();
			// Reads to the end of the stream rather than to the matching end tag, so any "add"
			// element after the root element is also loaded.
			while (!reader.EOF){
				if ((reader.NodeType == XmlNodeType.Element) && (reader.Name == "add")){
					// Deserialize consumes the whole "add" element, so the reader has already
					// moved on and no extra Read is needed in this branch.
					XmlKeyValue<TKey, TVal> tempType = (XmlKeyValue<TKey, TVal>) xmlSettings.Deserialize(reader);
					// A repeated key throws here and aborts the load.
					this.Add(tempType.Key, tempType.Value);
				}else{
					reader.Read();
				}
			}
		}

		/// <summary>
		/// Writes the XML.
		/// </summary>
		/// <param name="writer">Writer to write to.</param>
		public void WriteXml(XmlWriter writer) {
			foreach (TKey Key in this.Keys){
				writer.WriteStartElement("add");
				// Values are written with ToString, so they only round-trip when that text parses
				// back as the attribute type through XmlKeyValue.
				writer.WriteAttributeString("key",Key.ToString());
				writer.WriteAttributeString("value", this[Key].ToString());
				writer.WriteEndElement();
			}
		}
		#endregion
	}

	/// <summary>
	/// Structure of a Key value pair.
	/// </summary>
	/// <typeparam name="K">Type of the key</typeparam>
	/// <typeparam name="V">Type of the value.</typeparam>
	[Serializable]
	[XmlRoot("add")]
	public struct XmlKeyValue<K,V> {
		K key;
		V val;

		/// <summary>
		/// Initializes a new instance of the <see cref="XmlKeyValue&lt;K,V&gt;"/> struct.
		/// </summary>
		/// <param name="name">The name.</param>
		/// <param name="data">The data.</param>
		public XmlKeyValue(K name, V data) {
			key = name;
			val = data;
		}

		/// <summary>
		/// Gets or sets the key.
		/// </summary>
		[XmlAttribute("key")]
		public K Key{
			get {return key;}
			set {key = value;}
		}

		/// <summary>
		/// Gets or sets the value.
		/// </summary>
		[XmlAttribute("value")]
		public V Value{
			get {return val;}
			set {val = value;}
		}
	}
}
