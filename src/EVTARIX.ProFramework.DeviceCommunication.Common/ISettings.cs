using System;
using EVTARIX.ProFramework.DeviceCommunication.Common.Collections;

namespace EVTARIX.ProFramework.DeviceCommunication.Common
{
	/// <summary>
	/// Interface for loading and saving settings.
	/// </summary>
	public interface ISettings
	{
		/// <summary>
		/// Load xml settings file into collection.
		/// </summary>
		/// <param name="settingsFileName">File name to load from.</param>
		/// <returns>Collection of settings.</returns>
		System.Collections.Generic.Dictionary<string, string> LoadXmlSettings(String settingsFileName);
		/// <summary>
		/// Saves settings to xml file.
		/// </summary>
		/// <param name="xml">Collection holding settings.</param>
		/// <param name="settingsFileName">File name to save setting to.</param>
		void SaveXmlSettings(XmlSettingsDictionary<string, string> xml, String settingsFileName);

		/// <summary>
		/// Retrieves .Net ApplicationSettings.
		/// </summary>
		/// <param name="key">App setting name.</param>
		/// <returns>App setting value.</returns>
		string GetAppSetting(string key);
	}

}
