/*
 * Caches one portal's settings whose names are a fixed prefix plus one of the derived class's
 * managed keys, and writes them back. The constructor loads the matching rows from the data
 * provider once. SetSetting changes only the in-memory dictionary, and nothing reaches storage
 * until SaveSettings runs. The typed GetSetting overloads add the prefix and read from that cache,
 * so values stored elsewhere after construction are not seen.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Web.UI;
using System.Web.UI.WebControls;
using Welnovel.DNN.Modules.DMX.Common;
using Welnovel.DNN.Modules.DMX.Core8.Common;
using Welnovel.DNN.Modules.DMX.Core8.Common.Settings;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using Welnovel.DNN.Modules.DMX.Data;

namespace Welnovel.DNN.Modules.DMX.Core8.Common.Settings {

    /// <summary>
    /// This class simplifies the reading and writing of settings.
    /// all keys are prefixed by SettingPrefix and stored int the Settings Dictionary
    /// </summary>
    public abstract class DmxSettingsTable {
        public abstract string[] ManagedKeys { get; }

        public abstract string SettingPrefix { get; }
        
       

        private List<string> CompleteKeys { get; set; } = new List<string>();
        private Dictionary<string, string> Settings { get; set; } = new Dictionary<string, string>();

        private int _portalId = -1;

        /// <summary>
        /// ManagedKeys and SettingPrefix are read here, before any derived constructor body runs,
        /// so overrides must return values that don't depend on state set in that body.
        /// </summary>
        public DmxSettingsTable(int portalId) {
            _portalId = portalId;
            foreach(var key in ManagedKeys) {
                CompleteKeys.Add(SettingPrefix + key);
            }
            using (IDataReader dr = DataProvider.Instance().GetSettings(portalId)) {
                while (dr.Read()) {
                    string key = Convert.ToString(dr["SettingName"]);
                    // Rows with other names are skipped, so Settings starts with only the managed
                    // keys that already exist in storage.
                    if(CompleteKeys.Contains(key)) {
                        Settings.Add(key, dr["SettingValue"].GetString());
                    }
                }
            }
        }
        public abstract void UpdateSettings();

        /// <summary>
        /// Accepts any name, managed or not; the entry is added or overwritten and will be written
        /// by SaveSettings.
        /// </summary>
        public void SetSetting(string settingName, string settingValue) {
            if(Settings.ContainsKey(SettingPrefix+settingName)) {
                Settings[SettingPrefix + settingName] = settingValue;
            } else {
                Settings.Add(SettingPrefix + settingName, settingValue);
            }
        }
        /// <summary>
        /// Writes every cached entry, unchanged loaded values included, with one provider call per
        /// key.
        /// </summary>
        public void SaveSettings() {
            foreach(var key in Settings.Keys) {
                DataProvider.Instance().SetSetting(_portalId, key, Settings[key]);
            }
        }
        /// <summary>
        /// Names are passed without the prefix: with prefix "Dmx", a call for "Size" reads
        /// "DmxSize".
        /// </summary>
        public int GetSetting(string ValueName, int Variable) {
			return Settings.ReadValue(SettingPrefix + ValueName, Variable);
        }
        public string GetSetting(string ValueName, string Variable) {
            return Settings.ReadValue(SettingPrefix + ValueName, Variable);
        }
        public bool GetSetting(string ValueName, bool Variable) {
            return Settings.ReadValue(SettingPrefix + ValueName, Variable);
        }
        public DateTime GetSetting(string ValueName, DateTime Variable) {
            return Settings.ReadValue(SettingPrefix + ValueName, Variable);
        }
        public TimeSpan GetSetting(string ValueName, TimeSpan Variable) {
            return Settings.ReadValue(SettingPrefix + ValueName, Variable);
        }
    }
}
