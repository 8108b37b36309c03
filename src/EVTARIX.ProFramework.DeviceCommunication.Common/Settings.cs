/*
 * Reads and writes string settings files as properties/add key-value XML through
 * XmlSettingsDictionary, and looks up application settings from the configuration file.
 */
using System;
using System.Configuration;
using System.Xml.Serialization;
using System.Xml;

using EVTARIX.ProFramework.DeviceCommunication.Common.Collections;

namespace EVTARIX.ProFramework.DeviceCommunication.Common 
{
	public class Settings : ISettings
	{
		#region ISettings Members

		public System.Collections.Generic.Dictionary<string, string> LoadXmlSettings(string settingsFileName)
		{
			XmlSettingsDictionary<string, string> retVal=null;

			XmlSerializer ser = new XmlSerializer(typeof(XmlSettingsDictionary<string, string>));
			XmlTextReader reader = new XmlTextReader(settingsFileName);

			try{
				// Any read or parse failure is rethrown as an ApplicationException naming the
				// file, with the cause as the inner exception. The reader is closed either way.
				retVal = (XmlSettingsDictionary<string, string>) ser.Deserialize(reader);
			}
			catch(Exception ex) {
				throw new ApplicationException(
					"Exception while reading settings file "
					+settingsFileName, ex);
			}
			finally{
				reader.Close();
			}
			return retVal;
		}

		public void SaveXmlSettings(XmlSettingsDictionary<string, string> xml, string settingsFileName)
		{
			XmlSerializer ser = new XmlSerializer(typeof(XmlSettingsDictionary<string, string>));
			// Writes UTF-8 and replaces any existing file of that name.
			XmlTextWriter writer = new XmlTextWriter(settingsFileName,System.Text.Encoding.UTF8);
			try{
				ser.Serialize(writer,xml);
			}
			catch(Exception ex) {
				throw new ApplicationException(
					"Exception while saving settings file to "
					+settingsFileName, ex);
			}
			finally{
				writer.Close();
			}
		}


		public string GetAppSetting(string key)
		{
			// Returns null when the key is not configured.
			return(ConfigurationManager.AppSettings[key]);
		}
		#endregion
	}
}
