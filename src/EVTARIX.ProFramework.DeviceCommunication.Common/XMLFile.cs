using System;
using System.Xml;
using System.Xml.Serialization;
namespace EVTARIX.ProFramework.DeviceCommunication.Common
{
	/// <summary>
	/// The XMLFile class. 
	/// Saves and loads xml serializable class instances.
	/// </summary>
	public class XMLFile<TClass> where TClass : IXmlSerializable {

        /// <summary>
        /// Saves the specified class instance.
        /// </summary>
        /// <param name="classInstance">Instance to save.</param>
        /// <param name="fileName">Name of the file.</param>
        public void Save(TClass classInstance, String fileName)
        {
            XmlSerializer ser = new XmlSerializer(typeof(TClass));
            // Encoding.Default is the machine's ANSI code page, unlike the UTF-8 used by Settings,
            // so non-ASCII text can differ between machines.
            XmlTextWriter xwriter = new XmlTextWriter(fileName, System.Text.Encoding.Default);
            try{
                ser.Serialize(xwriter, classInstance);
            }
            catch(Exception ex) {
                throw new ApplicationException(
                    "Exception while saving xml file to "
                    +fileName, ex);
            }
            finally{
                xwriter.Close();
            }
		}

		/// <summary>
		/// load the specified xml file into class instance.
		/// </summary>
		/// <param name="fileName">Name of the file.</param>
		public TClass Load(String fileName)
		{
			// Stays default when deserialization fails, but the exception is rethrown, so that
			// value is never returned.
			TClass classInstance=default(TClass);

			XmlSerializer ser = new XmlSerializer(typeof(TClass));
			XmlTextReader xreader = new XmlTextReader(fileName);
			try{
				classInstance = (TClass)ser.Deserialize(xreader);
			}
			catch(Exception ex) {
				throw new ApplicationException(
					"Exception while reading frame xml file "
					+fileName, ex);
			}
			finally{
				xreader.Close();
			}

			return classInstance;
		}
	}
}
