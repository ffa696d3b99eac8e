/*
 * Holds the Lucene provider's per-portal search settings: the sort direction and the maximum
 * number of fetched hits. They are read with the "LuceneService_" key prefix, and the initializer
 * defaults are passed to ReadValue alongside each key. Instances are kept in the cache, one per
 * portal.
 */
using System;
using System.Runtime.Serialization;
using Welnovel.DNN.Modules.DMX.Core8.Common;
using Welnovel.DNN.Modules.DMX.Common.Settings;
using DotNetNuke.Common.Utilities;

namespace Welnovel.DNN.Modules.DMX.Core8.Services.Search.LuceneSearch
{
    [Serializable]
    public class ProviderSettings : DMXSettingsTable
    {
        public bool SearchDescending { get; set; } = true;
        public int MaxContentsSearchResults { get; set; } = 200;

        /// <summary>
        /// Deserialization constructor that passes the serialized data to the serializable base
        /// table.
        /// </summary>
        protected ProviderSettings(SerializationInfo info, StreamingContext context) : base(info, context) { }

        public ProviderSettings(int PortalId) : base(PortalId)
        {

                SearchDescending = this.ReadValue(SettingPrefix + "SearchDescending",SearchDescending);
                MaxContentsSearchResults = this.ReadValue(SettingPrefix + "MaxContentsSearchResults", MaxContentsSearchResults);

        }

        /// <summary>
        /// Returns the cached instance for the portal, loading and caching a new one on a miss.
        /// Callers in a portal therefore share one object until the cache drops it.
        /// </summary>
        public static ProviderSettings GetProviderSettings(int PortalId)
        {
            var as_ = (ProviderSettings)DataCache.GetCache(CacheKey(PortalId));
            if (as_ == null)
            {
                as_ = new ProviderSettings(PortalId);
                DataCache.SetCache(CacheKey(PortalId), as_);
            }
            return as_;
        }

        public static string CacheKey(int PortalId)
        {
            return "LuceneService_Settings_" + PortalId.ToString();
        }

        public override string SettingPrefix
        {
            get { return "LuceneService_"; }
        }
        public override string[] ManagedKeys
        {
            get
            {
                return new string[] { "SearchDescending", "MaxContentsSearchResults"};
            }
        }

        /// <summary>
        /// Writes both values, persists them, and then re-caches this instance, so
        /// GetProviderSettings returns the updated values.
        /// </summary>
        public override void UpdateSettings()
        {
           
            this.SetSetting("SearchDescending", SearchDescending.ToString());
            this.SetSetting("MaxContentsSearchResults", MaxContentsSearchResults.ToString());
            this.SaveSettings();
            DataCache.SetCache(CacheKey(this.PortalId), this);
        }

    }
}
