// Stand-in for DotNetNuke.Entities.Host, DotNetNuke.Entities.Controllers and DotNetNuke.Entities.Tabs (DNN
// host): host settings (dbo.HostSettings), the SMTP settings and allowed file extensions read from them,
// tabs (dbo.Tabs); only the members the module calls.
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using DotNetNuke.Data;
using DotNetNuke.Entities.Controllers;
using DotNetNuke.Entities.Portals;

namespace DotNetNuke.Entities.Controllers
{
    public class HostController
    {
        public static HostController Instance { get; } = new HostController();

        public Dictionary<string, string> GetSettingsDictionary()
        {
            return RequestCache.Get("hostsettings", () =>
            {
                var settings = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                foreach (DataRow row in Db.Table("SELECT SettingName, SettingValue FROM dbo.HostSettings").Rows)
                    settings[Db.Str(row, "SettingName")] = Db.Str(row, "SettingValue");
                return settings;
            });
        }

        public string GetString(string key, string defaultValue)
        {
            return GetSettingsDictionary().TryGetValue(key, out var value) && value != "" ? value : defaultValue;
        }

        // "Y"/"True" is true, "N"/"False" false, anything else the default.
        public bool GetBoolean(string key, bool defaultValue)
        {
            var value = GetString(key, "");
            if (value == "") return defaultValue;
            if (value.Equals("Y", StringComparison.OrdinalIgnoreCase) || value.Equals("True", StringComparison.OrdinalIgnoreCase)) return true;
            if (value.Equals("N", StringComparison.OrdinalIgnoreCase) || value.Equals("False", StringComparison.OrdinalIgnoreCase)) return false;
            return defaultValue;
        }
    }
}

namespace DotNetNuke.Entities.Host
{
    public class FileExtensionWhitelist
    {
        private readonly HashSet<string> _extensions;

        // extensions: "jpg,pdf,.doc" (with or without dots).
        public FileExtensionWhitelist(string extensions)
        {
            _extensions = new HashSet<string>((extensions ?? "").Split(new[] { ',', ';', ' ' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(e => e.Trim().TrimStart('.').ToLowerInvariant()));
        }

        public bool IsAllowedExtension(string extension)
        {
            return _extensions.Contains((extension ?? "").TrimStart('.').ToLowerInvariant());
        }
    }

    public static class Host
    {
        private static string Setting(string key) => HostController.Instance.GetString(key, "");

        public static string SMTPServer => Setting("SMTPServer");
        public static string SMTPAuthentication => Setting("SMTPAuthentication");
        public static string SMTPUsername => Setting("SMTPUsername");
        public static string SMTPPassword => Setting("SMTPPassword");
        public static bool EnableSMTPSSL => HostController.Instance.GetBoolean("SMTPEnableSSL", false);
        public static FileExtensionWhitelist AllowedExtensionWhitelist => new FileExtensionWhitelist(Setting("FileExtensions"));
    }
}

namespace DotNetNuke.Entities.Tabs
{
    public class TabInfo
    {
        public int TabID { get; set; } = -1;
        public int PortalID { get; set; } = -1;
        public string TabName { get; set; } = "";
        public bool IsSecure { get; set; }

        internal static TabInfo FromRow(DataRow row)
        {
            return new TabInfo
            {
                TabID = Db.Int(row, "TabID"), PortalID = Db.Int(row, "PortalID"), TabName = Db.Str(row, "TabName"), IsSecure = Db.Bool(row, "IsSecure"),
            };
        }
    }

    public class TabController
    {
        public TabInfo GetTab(int tabId, int portalId)
        {
            return RequestCache.Get("tab" + tabId + ":" + portalId, () => Db.First("SELECT * FROM dbo.Tabs WHERE TabID = @TabID AND (PortalID = @PortalID OR @PortalID < 0)",
                TabInfo.FromRow, "@TabID", tabId, "@PortalID", portalId));
        }
    }
}
