// Stand-in for DotNetNuke.Entities.Modules (DNN host): module instances (dbo.Modules/TabModules), their
// settings (dbo.ModuleSettings), desktop modules and definitions, the module control base
// classes with their module context, module actions; only the members the module calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Web.UI;
using DotNetNuke.Common;
using DotNetNuke.Data;
using DotNetNuke.Entities.Modules.Actions;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Security;

namespace DotNetNuke.Entities.Modules
{
    public interface IHydratable
    {
        void Fill(IDataReader dr);
        int KeyID { get; set; }
    }

    public interface IActionable
    {
        ModuleActionCollection ModuleActions { get; }
    }

    public interface IPortable
    {
        string ExportModule(int moduleID);
        void ImportModule(int moduleID, string content, string version, int userID);
    }

    public interface IUpgradeable
    {
        string UpgradeModule(string version);
    }

    public class DesktopModuleInfo
    {
        public int DesktopModuleID { get; set; } = -1;
        public string ModuleName { get; set; } = "";
        public string FolderName { get; set; } = "";
        public string Version { get; set; } = "";
        public string BusinessControllerClass { get; set; } = "";

        internal static DesktopModuleInfo FromRow(DataRow row)
        {
            return new DesktopModuleInfo
            {
                DesktopModuleID = Db.Int(row, "DesktopModuleID"),
                ModuleName = Db.Str(row, "ModuleName"),
                FolderName = Db.Str(row, "FolderName"),
                Version = Db.Str(row, "Version"),
                BusinessControllerClass = Db.Str(row, "BusinessControllerClass"),
            };
        }
    }

    public class DesktopModuleController
    {
        // The desktop modules installed (all portals share them), by DesktopModuleID.
        public static Dictionary<int, DesktopModuleInfo> GetDesktopModules(int portalID)
        {
            return Db.List("SELECT * FROM dbo.DesktopModules ORDER BY DesktopModuleID", DesktopModuleInfo.FromRow).ToDictionary(d => d.DesktopModuleID);
        }

        internal static DesktopModuleInfo GetDesktopModule(int desktopModuleId)
        {
            return RequestCache.Get("desktopmodule" + desktopModuleId,
                () => Db.First("SELECT * FROM dbo.DesktopModules WHERE DesktopModuleID = @ID", DesktopModuleInfo.FromRow, "@ID", desktopModuleId));
        }
    }

    public class ModuleInfo
    {
        private Hashtable _moduleSettings;

        public int ModuleID { get; set; } = -1;
        public int TabID { get; set; } = -1;
        public int PortalID { get; set; } = -1;
        public int ModuleDefID { get; set; } = -1;
        public int DesktopModuleID { get; set; } = -1;
        public string ModuleTitle { get; set; } = "";
        public bool IsDeleted { get; set; }

        public DesktopModuleInfo DesktopModule => DesktopModuleController.GetDesktopModule(DesktopModuleID) ?? new DesktopModuleInfo();

        // dbo.ModuleSettings of this module (name → value).
        public Hashtable ModuleSettings
        {
            get { return _moduleSettings ?? (_moduleSettings = ModuleController.ReadSettings("ModuleSettings", "ModuleID", ModuleID)); }
            set { _moduleSettings = value; }
        }

        internal static ModuleInfo FromRow(DataRow row)
        {
            return new ModuleInfo
            {
                ModuleID = Db.Int(row, "ModuleID"),
                TabID = Db.Int(row, "TabID"),
                PortalID = Db.Int(row, "PortalID"),
                ModuleDefID = Db.Int(row, "ModuleDefID"),
                DesktopModuleID = Db.Int(row, "DesktopModuleID"),
                ModuleTitle = Db.Str(row, "ModuleTitle"),
                IsDeleted = Db.Bool(row, "IsDeleted"),
            };
        }
    }

    public class ModuleController
    {
        private const string Select =
            "SELECT m.ModuleID, m.PortalID, m.ModuleDefID, m.IsDeleted, md.DesktopModuleID, tm.TabID," +
            " COALESCE(tm.ModuleTitle, m.ModuleTitle) AS ModuleTitle FROM dbo.Modules m" +
            " LEFT JOIN dbo.ModuleDefinitions md ON md.ModuleDefID = m.ModuleDefID" +
            " LEFT JOIN dbo.TabModules tm ON tm.ModuleID = m.ModuleID";

        internal static Hashtable ReadSettings(string table, string keyColumn, int key)
        {
            var settings = new Hashtable(StringComparer.OrdinalIgnoreCase);
            if (key < 0) return settings;
            foreach (DataRow row in Db.Table("SELECT SettingName, SettingValue FROM dbo." + table + " WHERE " + keyColumn + " = @Key", "@Key", key).Rows)
                settings[Db.Str(row, "SettingName")] = Db.Str(row, "SettingValue");
            return settings;
        }

        internal static void WriteSetting(string table, string keyColumn, int key, string name, string value)
        {
            Db.Execute("INSERT INTO dbo." + table + " (" + keyColumn + ", SettingName, SettingValue) VALUES (@Key, @Name, @Value)" +
                       " ON CONFLICT (" + keyColumn + ", SettingName) DO UPDATE SET SettingValue = EXCLUDED.SettingValue",
                "@Key", key, "@Name", name, "@Value", value ?? "");
        }

        // The module on its first tab (tabId < 0) or on the given tab.
        public ModuleInfo GetModule(int moduleID)
        {
            return GetModule(moduleID, -1);
        }

        public ModuleInfo GetModule(int moduleID, int tabID)
        {
            return Db.First(Select + " WHERE m.ModuleID = @ModuleID AND (@TabID < 0 OR tm.TabID = @TabID) ORDER BY tm.TabModuleID",
                ModuleInfo.FromRow, "@ModuleID", moduleID, "@TabID", tabID);
        }

        // The module instances placed on the tab, in pane order, by ModuleID.
        public Dictionary<int, ModuleInfo> GetTabModules(int tabId)
        {
            return Db.List(Select + " WHERE tm.TabID = @TabID AND tm.IsDeleted = 0 AND m.IsDeleted = 0 ORDER BY tm.PaneName, tm.ModuleOrder, tm.TabModuleID",
                ModuleInfo.FromRow, "@TabID", tabId).ToDictionary(m => m.ModuleID);
        }

        public void UpdateModuleSetting(int moduleId, string settingName, string settingValue)
        {
            WriteSetting("ModuleSettings", "ModuleID", moduleId, settingName, settingValue);
        }
    }

    // What a module control knows about its instance: the configuration (ModuleInfo) and the request's portal.
    public class ModuleInstanceContext
    {
        private int _nextActionId = -1;

        public ModuleInfo Configuration { get; set; }

        public PortalSettings PortalSettings => PortalSettings.Current;

        public int PortalId => Configuration != null && Configuration.PortalID > -1 ? Configuration.PortalID : PortalSettings?.PortalId ?? -1;

        public int TabId => Configuration != null && Configuration.TabID > -1 ? Configuration.TabID : PortalSettings?.ActiveTab?.TabID ?? -1;

        public int ModuleId
        {
            get { return Configuration?.ModuleID ?? -1; }
            set { (Configuration ?? (Configuration = new ModuleInfo())).ModuleID = value; }
        }

        public int GetNextActionID() => ++_nextActionId;

        // Superusers and the portal's administrators may edit a module.
        public bool IsEditable
        {
            get
            {
                // Module edit permissions given to other roles play no part here, unlike DNN,
                // whose IsEditable also lets users edit through the module's permissions.
                var user = UserController.GetCurrentUserInfo();
                if (user.IsSuperUser) return true;
                var portal = new PortalController().GetPortal(PortalId);
                return user.UserID > -1 && portal != null && user.IsInRole(portal.AdministratorRoleName);
            }
        }

        public string EditUrl(string controlKey) => EditUrl("", "", controlKey);

        public string EditUrl(string keyName, string keyValue, string controlKey) => EditUrl(keyName, keyValue, controlKey, new string[0]);

        // ~/Default.aspx?tabid=N&ctl=Key&mid=M[&keyName=keyValue][&more]
        public string EditUrl(string keyName, string keyValue, string controlKey, params string[] additionalParameters)
        {
            var parameters = new List<string> { "mid=" + ModuleId };
            if (!string.IsNullOrEmpty(keyName) && !string.IsNullOrEmpty(keyValue)) parameters.Add(keyName + "=" + keyValue);
            if (additionalParameters != null) parameters.AddRange(additionalParameters);
            return Globals.NavigateURL(TabId, string.IsNullOrEmpty(controlKey) ? "Edit" : controlKey, parameters.ToArray());
        }
    }

    public class PortalModuleBase : System.Web.UI.UserControl
    {
        private ModuleInstanceContext _moduleContext;
        private string _localResourceFile;

        public ModuleInstanceContext ModuleContext => _moduleContext ?? (_moduleContext = new ModuleInstanceContext());

        public ModuleInfo ModuleConfiguration
        {
            get { return ModuleContext.Configuration; }
            set { ModuleContext.Configuration = value; }
        }

        public int ModuleId
        {
            get { return ModuleContext.ModuleId; }
            set { ModuleContext.ModuleId = value; }
        }

        public int PortalId => ModuleContext.PortalId;
        public int TabId => ModuleContext.TabId;
        public PortalSettings PortalSettings => ModuleContext.PortalSettings;
        public PortalAliasInfo PortalAlias => PortalSettings?.PortalAlias;
        public UserInfo UserInfo => UserController.GetCurrentUserInfo();
        public bool IsEditable => ModuleContext.IsEditable;
        public int GetNextActionID => ModuleContext.GetNextActionID();

        // <control folder>/App_LocalResources/<ID> (or the control's file name when it has no ID), unless set.
        public string LocalResourceFile
        {
            get
            {
                if (_localResourceFile != null) return _localResourceFile;
                var name = string.IsNullOrEmpty(ID) ? Path.GetFileName(AppRelativeVirtualPath ?? "") : ID;
                if (string.IsNullOrEmpty(name)) name = GetType().Name;
                return TemplateSourceDirectory + "/" + Services.Localization.Localization.LocalResourceDirectory + "/" + name;
            }
            set { _localResourceFile = value; }
        }

        public string LocalizeString(string key) => Services.Localization.Localization.GetString(key, LocalResourceFile);

        // Before rendering, controls and list items marked resourcekey="key" take key.Text (validators
        // key.ErrorMessage) and key.ToolTip from this module's resources where present, and data grid
        // headers HeaderText.Header (nested modules do their own).
        protected override void Render(HtmlTextWriter writer)
        {
            LocalizeControls(this);
            base.Render(writer);
        }

        private void LocalizeControls(Control parent)
        {
            foreach (Control control in parent.Controls)
            {
                if (control is PortalModuleBase) continue;
                if (control is System.Web.UI.WebControls.DataGrid grid) Services.Localization.Localization.LocalizeDataGrid(ref grid, LocalResourceFile);
                if (control is System.Web.UI.WebControls.ListControl list)
                    foreach (System.Web.UI.WebControls.ListItem item in list.Items)
                        if (item.Attributes["resourcekey"] is string itemKey && LocalizeString(itemKey + ".Text") is var itemText && itemText != "") item.Text = itemText;
                var key = (control as System.Web.UI.WebControls.WebControl)?.Attributes["resourcekey"]
                          ?? (control as System.Web.UI.HtmlControls.HtmlControl)?.Attributes["resourcekey"];
                if (!string.IsNullOrEmpty(key))
                {
                    var text = LocalizeString(key + ".Text");
                    if (control is System.Web.UI.WebControls.BaseValidator validator)
                    {
                        var message = LocalizeString(key + ".ErrorMessage");
                        if (message != "") validator.ErrorMessage = message;
                        if (text != "") validator.Text = text;
                    }
                    else if (text != "")
                        switch (control)
                        {
                            case System.Web.UI.WebControls.Label c: c.Text = text; break;
                            case System.Web.UI.WebControls.LinkButton c: c.Text = text; break;
                            case System.Web.UI.WebControls.Button c: c.Text = text; break;
                            case System.Web.UI.WebControls.CheckBox c: c.Text = text; break;
                            case System.Web.UI.WebControls.HyperLink c: c.Text = text; break;
                            case System.Web.UI.WebControls.ImageButton c: c.AlternateText = text; break;
                            case System.Web.UI.WebControls.Image c: c.AlternateText = text; break;
                            case System.Web.UI.HtmlControls.HtmlGenericControl c: c.InnerText = text; break;
                        }
                    var toolTip = LocalizeString(key + ".ToolTip");
                    if (toolTip != "" && control is System.Web.UI.WebControls.WebControl web) web.ToolTip = toolTip;
                }
                if (control.HasControls()) LocalizeControls(control);
            }
        }

        // Helpers the module controls call unqualified.
        public string NavigateURL() => Globals.NavigateURL();
        public string NavigateURL(int tabID) => Globals.NavigateURL(tabID);
        public string NavigateURL(int tabID, string controlKey, params string[] additionalParameters) => Globals.NavigateURL(tabID, controlKey, additionalParameters);
        public string AddHTTP(string url) => Globals.AddHTTP(url);
        public DataTable ConvertDataReaderToDataTable(IDataReader reader) => Globals.ConvertDataReaderToDataTable(reader);
        public void LogException(Exception exc) => Services.Exceptions.Exceptions.LogException(exc);

        public string EditUrl(string controlKey) => ModuleContext.EditUrl(controlKey);
        public string EditUrl(string keyName, string keyValue, string controlKey) => ModuleContext.EditUrl(keyName, keyValue, controlKey);

        public string EditUrl(string keyName, string keyValue, string controlKey, params string[] additionalParameters) =>
            ModuleContext.EditUrl(keyName, keyValue, controlKey, additionalParameters);
    }

    // A module's settings control: the host calls LoadSettings when it is first shown and
    // UpdateSettings when the user saves.
    public class ModuleSettingsBase : PortalModuleBase
    {
        public virtual void LoadSettings() { }

        public virtual void UpdateSettings() { }
    }
}

namespace DotNetNuke.Entities.Modules.Actions
{
    public class ModuleAction
    {
        public string Title { get; set; } = "";
        public string Url { get; set; } = "";
        public SecurityAccessLevel Secure { get; set; }
        public bool Visible { get; set; } = true;
        public bool NewWindow { get; set; }
    }

    public class ModuleActionCollection : List<ModuleAction>
    {
        public ModuleAction Add(int id, string title, string cmdName, string cmdArg, string icon, string url, bool useActionEvent, SecurityAccessLevel secure, bool visible, bool newWindow)
        {
            // The id, cmdName, cmdArg, icon and useActionEvent arguments are dropped, unlike DNN,
            // whose ModuleAction keeps each of them as a property of the action.
            var action = new ModuleAction { Title = title, Url = url, Secure = secure, Visible = visible, NewWindow = newWindow };
            Add(action);
            return action;
        }

        // The actions the current user may see on the module: Edit needs edit rights, Host a superuser.
        public IEnumerable<ModuleAction> Allowed(ModuleInstanceContext context)
        {
            return this.Where(a => a.Visible && (
                a.Secure == SecurityAccessLevel.Host ? UserController.GetCurrentUserInfo().IsSuperUser :
                a.Secure == SecurityAccessLevel.Edit ? context.IsEditable : true));
        }
    }
}

namespace DotNetNuke.Entities.Modules.Definitions
{
    public class ModuleDefinitionInfo
    {
        public string FriendlyName { get; set; } = "";
    }

    public class ModuleDefinitionController
    {
        public static ModuleDefinitionInfo GetModuleDefinitionByID(int moduleDefID)
        {
            return Db.First("SELECT * FROM dbo.ModuleDefinitions WHERE ModuleDefID = @ID",
                r => new ModuleDefinitionInfo { FriendlyName = Db.Str(r, "FriendlyName") },
                "@ID", moduleDefID);
        }
    }
}
