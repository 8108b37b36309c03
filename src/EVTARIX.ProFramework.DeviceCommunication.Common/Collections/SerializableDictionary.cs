using System.Collections.Generic;
using System.Xml.Serialization;
using System.Xml;
using System.Xml.Schema;

namespace EVTARIX.ProFramework.DeviceCommunication.Common.Collections
{
	#region SerializableDictionary class definition

	/// <summary>
	/// Represents a collection of keys and values.
	/// Supports generic xml serialization / deserialization
	///  </summary>
	/// <typeparam name="TKey"></typeparam>
	/// <typeparam name="TValue"></typeparam>
	[XmlRoot("dictionary")]
	public class SerializableDictionary<TKey, TValue> : Dictionary<TKey, TValue>, IXmlSerializable
	{
		#region IXmlSerializable Members

		public XmlSchema GetSchema() {
			return null;
		}

		/// <summary>
		/// Reads the XML.
		/// </summary>
		/// <param name="reader">Exact XmlReader to read with. It assumes that the reader is already on the element you want to read.</param>
		public void ReadXml(XmlReader reader)
		{
			XmlSerializer keySerializer = new XmlSerializer(typeof(TKey));
			XmlSerializer valueSerializer = new XmlSerializer(typeof(TValue));

			// assume it is already on the current element
			bool wasEmpty = reader.IsEmptyElement;
			// Records the flag before Read() because after the move the reader sits on the next
			// node; an empty <dictionary/> has no end tag to consume, so returning here avoids
			// reading past it.
			reader.Read();

			if (wasEmpty)
				return;
				
			// Each pass consumes one whole <item> element; the loop ends at the dictionary's own
			// end tag, which is consumed after the loop.
			while (reader.NodeType != System.Xml.XmlNodeType.EndElement)
			{
				reader.ReadStartElement("item");

				reader.ReadStartElement("key");
				TKey key = (TKey)keySerializer.Deserialize(reader);
				reader.ReadEndElement();

				reader.ReadStartElement("value");
				TValue value = (TValue)valueSerializer.Deserialize(reader);
				reader.ReadEndElement();

				// Add throws on a repeated key, so a file holding the same key twice fails to load
				// instead of keeping the last value.
				this.Add(key, value);

				reader.ReadEndElement();
				// Skips whitespace between items so the EndElement test on the next pass sees a
				// real node.
				reader.MoveToContent();
			}
			reader.ReadEndElement();
		}

		/// <summary>
		/// Writes the XML.
		/// </summary>
		/// <param name="writer">Writer to write to.</param>
		public void WriteXml(XmlWriter writer)
		{
			XmlSerializer keySerializer = new XmlSerializer(typeof(TKey));
			XmlSerializer valueSerializer = new XmlSerializer(typeof(TValue));

			// No outer element is written; the serializer supplies the "dictionary" root, and the
			// layout matches what ReadXml expects: item, then key, then value.
			foreach (TKey key in this.Keys)
			{
				writer.WriteStartElement("item");

				writer.WriteStartElement("key");
				keySerializer.Serialize(writer, key);
				writer.WriteEndElement();

				writer.WriteStartElement("value");
				TValue value = this[key];
				valueSerializer.Serialize(writer, value);
				writer.WriteEndElement();

				writer.WriteEndElement();
			}
		}
		#endregion
	}
	#endregion
}
