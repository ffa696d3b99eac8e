// Stand-in for DotNetNuke.Entities.Portals (DNN host): portals, portal aliases and the current portal's
// settings, read from the dbo.Portals/PortalAlias/Roles tables; only the members the module calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Web;
using DotNetNuke.Abstractions.Portals;
using DotNetNuke.Common;
using DotNetNuke.Data;
using DotNetNuke.Entities.Tabs;

namespace DotNetNuke.Abstractions.Portals
{
    public interface IPortalAliasInfo
    {
        string HttpAlias { get; }
    }
}

namespace DotNetNuke.Entities.Portals
{
    // Per-request memo: inside a request each lookup hits the database once.
    internal static class RequestCache
    {
        public static T Get<T>(string key, Func<T> load) where T : class
        {
            var items = HttpContext.Current?.Items;
            if (items == null) return load();
            key = "dnn:" + key;
            if (items[key] is T value) return value;
            value = load();
            if (value != null) items[key] = value;
            return value;
        }
    }

    public class PortalInfo
    {
        public int PortalID { get; set; } = -1;
        public string PortalName { get; set; } = "";
        public string Description { get; set; } = "";
        public string LogoFile { get; set; } = "";
        public string FooterText { get; set; } = "";
        public string Currency { get; set; } = "";
        public string HomeDirectory { get; set; } = "";
        public string DefaultLanguage { get; set; } = "";
        public string Email { get; set; } = "";
        public int AdministratorId { get; set; } = -1;
        public int AdministratorRoleId { get; set; } = -1;
        public string AdministratorRoleName { get; set; } = "";
        public int HomeTabId { get; set; } = -1;

        public string HomeDirectoryMapPath =>
            Path.Combine(Globals.ApplicationMapPath, HomeDirectory.Replace('\\', '/').Trim('/')) + Path.DirectorySeparatorChar;

        internal static PortalInfo FromRow(DataRow row)
        {
            return new PortalInfo
            {
                PortalID = Db.Int(row, "PortalID"),
                PortalName = Db.Str(row, "PortalName"),
                Description = Db.Str(row, "Description"),
                LogoFile = Db.Str(row, "LogoFile"),
                FooterText = Db.Str(row, "FooterText"),
                Currency = Db.Str(row, "Currency"),
                HomeDirectory = Db.Str(row, "HomeDirectory"),
                DefaultLanguage = Db.Str(row, "DefaultLanguage"),
                Email = Db.Str(row, "Email"),
                AdministratorId = Db.Int(row, "AdministratorId"),
                AdministratorRoleId = Db.Int(row, "AdministratorRoleId"),
                AdministratorRoleName = Db.Str(row, "AdministratorRoleName"),
                HomeTabId = Db.Int(row, "HomeTabId"),
            };
        }

        internal const string Select =
            "SELECT p.*, ar.RoleName AS AdministratorRoleName FROM dbo.Portals p LEFT JOIN dbo.Roles ar ON ar.RoleID = p.AdministratorRoleId";
    }

    public interface IPortalController
    {
        PortalInfo GetPortal(int portalId);
        ArrayList GetPortals();
        PortalSettings GetCurrentPortalSettings();
        PortalSettings GetCurrentSettings();
    }

    public class PortalController : IPortalController
    {
        public static IPortalController Instance => Framework.ServiceLocator<IPortalController, PortalController>.Instance;

        public PortalInfo GetPortal(int portalId)
        {
            // Portals are cached only for the current request here, so outside a request every
            // call reads the database; DNN keeps them in its shared data cache across requests.
            return RequestCache.Get("portal" + portalId,
                () => Db.First(PortalInfo.Select + " WHERE p.PortalID = @PortalID", PortalInfo.FromRow, "@PortalID", portalId));
        }

        public ArrayList GetPortals()
        {
            return new ArrayList(Db.List(PortalInfo.Select + " ORDER BY p.PortalID", PortalInfo.FromRow));
        }

        public PortalSettings GetCurrentPortalSettings()
        {
            return PortalSettings.Current;
        }

        public PortalSettings GetCurrentSettings()
        {
            return PortalSettings.Current;
        }
    }

    public class PortalAliasInfo : IPortalAliasInfo
    {
        public int PortalID { get; set; } = -1;
        public string HTTPAlias { get; set; } = "";
        string IPortalAliasInfo.HttpAlias => HTTPAlias;

        internal static PortalAliasInfo FromRow(DataRow row)
        {
            return new PortalAliasInfo { PortalID = Db.Int(row, "PortalID"), HTTPAlias = Db.Str(row, "HTTPAlias") };
        }
    }

    public class PortalAliasController
    {
        public static PortalAliasController Instance { get; } = new PortalAliasController();

        public PortalAliasInfo GetPortalAlias(string alias)
        {
            return Db.First("SELECT * FROM dbo.PortalAlias WHERE HTTPAlias = @HTTPAlias", PortalAliasInfo.FromRow, "@HTTPAlias", alias);
        }

        public IEnumerable<PortalAliasInfo> GetPortalAliasesByPortalId(int portalId)
        {
            return Db.List("SELECT * FROM dbo.PortalAlias WHERE PortalID = @PortalID ORDER BY PortalAliasID", PortalAliasInfo.FromRow, "@PortalID", portalId);
        }
    }

    // The settings of the portal a request is for. The host page puts them into
    // HttpContext.Items["PortalSettings"]; without it the portal is found from the request's alias.
    public class PortalSettings
    {
        public int PortalId { get; set; } = -1;
        public string PortalName { get; set; } = "";
        public string HomeDirectoryMapPath { get; set; } = "";
        public string DefaultLanguage { get; set; } = "";
        public int AdministratorId { get; set; } = -1;
        public int AdministratorRoleId { get; set; } = -1;
        public string AdministratorRoleName { get; set; } = "";
        public PortalAliasInfo PortalAlias { get; set; }
        public TabInfo ActiveTab { get; set; } = new TabInfo();

        public PortalSettings(int tabId, int portalId)
        {
            Load(new PortalController().GetPortal(portalId), tabId);
            foreach (var alias in new PortalAliasController().GetPortalAliasesByPortalId(portalId)) { PortalAlias = alias; break; }
        }

        public PortalSettings(int tabId, PortalAliasInfo portalAlias)
        {
            PortalAlias = portalAlias;
            Load(new PortalController().GetPortal(portalAlias.PortalID), tabId);
        }

        private void Load(PortalInfo portal, int tabId)
        {
            if (portal == null) return;
            PortalId = portal.PortalID;
            PortalName = portal.PortalName;
            HomeDirectoryMapPath = portal.HomeDirectoryMapPath;
            DefaultLanguage = portal.DefaultLanguage;
            AdministratorId = portal.AdministratorId;
            AdministratorRoleId = portal.AdministratorRoleId;
            AdministratorRoleName = portal.AdministratorRoleName;
            if (tabId < 0) tabId = portal.HomeTabId;
            ActiveTab = (tabId < 0 ? null : new TabController().GetTab(tabId, PortalId)) ?? new TabInfo { PortalID = PortalId };
        }

        public static PortalSettings Current
        {
            get
            {
                var context = HttpContext.Current;
                if (context == null) return null;
                if (context.Items["PortalSettings"] is PortalSettings settings) return settings;
                // When the host page has not put the settings into HttpContext.Items, this stub
                // finds the portal from the request's alias and stores the result there. DNN's
                // PortalController.GetCurrentPortalSettings returns only that item, so it gives
                // null in that case.
                var alias = new PortalAliasController().GetPortalAlias(Globals.GetDomainName(context.Request, true).TrimEnd('/'))
                            ?? new PortalAliasController().GetPortalAlias(context.Request.Url.Host);
                if (alias == null) return null;
                int.TryParse(context.Request.QueryString["tabid"], out var tabId);
                settings = new PortalSettings(tabId > 0 ? tabId : -1, alias);
                context.Items["PortalSettings"] = settings;
                return settings;
            }
        }
    }
}
