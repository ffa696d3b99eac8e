// Stand-in for DotNetNuke.Framework.DefaultPage (the DNN host's page, ~/Default.aspx) and the few host
// screens around it: the request's portal (from its alias) and tab; the tab's module instances, each in a
// container with its actions; for ctl=<key> the module control of that key (module mid / ModuleId) as the
// module's manifest (.dnn in its folder) maps it, shown only at the control's security level; ctl=Module:
// the module's Settings control (ModuleSettingsBase) with Update/Cancel; ctl=ExportModule / ctl=ImportModule
// (moduleid, for a business controller that is IPortable): the module's content as DNN exports it, as text
// to copy, and a box to paste such a text into for the module; ctl=Login / ctl=Logoff: sign-in and sign-out;
// ctl=Schedule (superusers): the scheduled tasks, each with "Run now".
using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml;
using DotNetNuke.Common;
using DotNetNuke.Data;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Actions;
using DotNetNuke.Entities.Modules.Definitions;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Security.Membership;
using DotNetNuke.Services.Scheduling;

namespace DotNetNuke.Framework
{
    public class DefaultPage : PageBase
    {
        protected PlaceHolder ContentPane;

        private PortalSettings _portal;
        private ModuleSettingsBase _settingsControl;

        private int TabId => _portal.ActiveTab.TabID;

        private static UserInfo CurrentUser => UserController.GetCurrentUserInfo();

        // The portal of the request's alias (PortalSettings.Current puts it into Items["PortalSettings"]),
        // and its language as the request's culture.
        protected override void InitializeCulture()
        {
            _portal = PortalSettings.Current;
            // The culture comes only from the portal's default language, or en-US when none is
            // set. DNN's own page first considers a language asked for in the URL, a cookie or the
            // user's profile, and only then falls back to the portal default.
            var culture = new CultureInfo(string.IsNullOrEmpty(_portal?.DefaultLanguage) ? "en-US" : _portal.DefaultLanguage);
            Thread.CurrentThread.CurrentCulture = culture;
            Thread.CurrentThread.CurrentUICulture = culture;
            base.InitializeCulture();
        }

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            if (_portal == null)
            {
                Add(ContentPane, "<p>No portal has the alias " + HttpUtility.HtmlEncode(Request.Url.Host) + ".</p>");
                return;
            }
            Title = _portal.PortalName + (_portal.ActiveTab.TabName == "" ? "" : " - " + _portal.ActiveTab.TabName);
            AddUserBar();
            var key = Request.QueryString["ctl"] ?? "";
            switch (key.ToLowerInvariant())
            {
                case "login": ShowLogin(); break;
                case "logoff":
                    FormsAuthentication.SignOut();
                    Response.Redirect(Globals.NavigateURL(TabId), true);
                    break;
                case "schedule": ShowSchedule(); break;
                case "module": ShowModuleSettings(); break;
                case "exportmodule": case "importmodule": ShowContent(key.ToLowerInvariant() == "importmodule"); break;
                case "":
                    // Every module on the tab is shown here without checking its view permissions.
                    // DNN renders a module only for users allowed to view it.
                    foreach (var module in new ModuleController().GetTabModules(TabId).Values) ShowModule(module, "");
                    break;
                default:
                    var selected = RequestedModule();
                    if (selected == null) Add(ContentPane, "<p>No module for this control.</p>");
                    else ShowModule(selected, key);
                    break;
            }
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            if (_settingsControl != null && !IsPostBack) _settingsControl.LoadSettings();
        }

        private static void Add(Control parent, string html) => parent.Controls.Add(new LiteralControl(html));

        private void AddUserBar()
        {
            var user = CurrentUser;
            var links = "<a href=\"" + Globals.NavigateURL(TabId) + "\">" + HttpUtility.HtmlEncode(_portal.PortalName) + "</a> | ";
            if (user.UserID < 0)
                links += "<a href=\"" + Globals.NavigateURL(TabId, "Login") + "\">Sign in</a>";
            else
            {
                links += "Signed in as " + HttpUtility.HtmlEncode(user.DisplayName == "" ? user.Username : user.DisplayName);
                if (user.IsSuperUser) links += " | <a href=\"" + Globals.NavigateURL(TabId, "Schedule") + "\">Schedule</a>";
                links += " | <a href=\"" + Globals.NavigateURL(TabId, "Logoff") + "\">Sign out</a>";
            }
            Add(ContentPane, "<div class=\"dnnUserBar\">" + links + "</div>");
        }

        // The module named by mid (EditUrl) or ModuleId (module settings), on this tab if it is there.
        private ModuleInfo RequestedModule()
        {
            if (!int.TryParse(Request.QueryString["mid"] ?? Request.QueryString["ModuleId"], out var moduleId)) return null;
            var module = new ModuleController().GetModule(moduleId, TabId) ?? new ModuleController().GetModule(moduleId);
            return module == null || module.PortalID != _portal.PortalId || module.IsDeleted ? null : module;
        }

        // The <moduleControl> of the key in the manifest of the module's folder, for its definition.
        private static XmlElement ManifestControl(ModuleInfo module, string key)
        {
            // Control entries come from the .dnn manifest files in the module's folder, read again
            // on every call. DNN instead looks the control up in the module control data it
            // records at install. So an edited manifest takes effect here at once, but does not in
            // DNN until the module is reinstalled.
            var definition = ModuleDefinitionController.GetModuleDefinitionByID(module.ModuleDefID);
            var folder = Path.Combine(Globals.ApplicationMapPath, "DesktopModules", module.DesktopModule.FolderName);
            if (definition == null || !Directory.Exists(folder)) return null;
            foreach (var file in Directory.GetFiles(folder, "*.dnn"))
            {
                var manifest = new XmlDocument();
                manifest.Load(file);
                foreach (XmlElement element in manifest.SelectNodes("//moduleDefinition"))
                {
                    if (!string.Equals(element["friendlyName"]?.InnerText, definition.FriendlyName, StringComparison.OrdinalIgnoreCase)) continue;
                    foreach (XmlElement control in element.SelectNodes("moduleControls/moduleControl"))
                        if (string.Equals(control["controlKey"]?.InnerText ?? "", key, StringComparison.OrdinalIgnoreCase)) return control;
                }
            }
            return null;
        }

        // View and Anonymous controls for everybody, Edit and Admin for those who may edit the module
        // (the portal's administrators), Host for superusers.
        private bool MayOpen(string controlType, ModuleInstanceContext context)
        {
            switch (controlType)
            {
                case "": case "View": case "Anonymous": return true;
                case "Edit": case "Admin": return context.IsEditable;
                case "Host": return CurrentUser.IsSuperUser;
                default: return false;
            }
        }

        private void Denied()
        {
            if (CurrentUser.UserID < 0)
                Response.Redirect(Globals.NavigateURL(TabId, "Login", "returnurl=" + HttpUtility.UrlEncode(Request.RawUrl)), true);
            Add(ContentPane, "<p class=\"NormalRed\">Access denied.</p>");
        }

        // Loads the control of the key for the module: its configuration and id set as DNN sets them.
        private Control LoadModuleControl(ModuleInfo module, string key, Panel container)
        {
            var entry = ManifestControl(module, key);
            if (entry == null)
            {
                Add(ContentPane, "<p>The module has no control '" + HttpUtility.HtmlEncode(key) + "'.</p>");
                return null;
            }
            if (!MayOpen(entry["controlType"]?.InnerText ?? "", new ModuleInstanceContext { Configuration = module }))
            {
                Denied();
                return null;
            }
            if (File.Exists(Path.Combine(Globals.ApplicationMapPath, "DesktopModules", module.DesktopModule.FolderName, "module.css")))
                PageBase.RegisterStyleSheet(this, "~/DesktopModules/" + module.DesktopModule.FolderName + "/module.css");
            var source = entry["controlSrc"].InnerText.Trim();
            var control = LoadControl("~/" + source.TrimStart('~', '/'));
            control.ID = Path.GetFileNameWithoutExtension(source);
            if (control is PortalModuleBase moduleControl) moduleControl.ModuleConfiguration = module;
            var title = entry["controlTitle"]?.InnerText;
            Add(container, "<h2 class=\"Head\">" + HttpUtility.HtmlEncode(string.IsNullOrEmpty(title) ? module.ModuleTitle : title) + "</h2>");
            ContentPane.Controls.Add(container);
            return control;
        }

        private void ShowModule(ModuleInfo module, string key)
        {
            var container = new Panel { CssClass = "DnnModule DnnModule-" + module.ModuleID };
            var control = LoadModuleControl(module, key, container);
            if (control == null) return;
            var actions = new PlaceHolder();
            container.Controls.Add(actions);
            container.Controls.Add(control);
            // The actions are read once the control is in the page (they build URLs from it); DNN adds
            // the module settings for those who may edit the module.
            PreRender += (sender, e) =>
            {
                var context = new ModuleInstanceContext { Configuration = module };
                var list = (control as IActionable)?.ModuleActions ?? new ModuleActionCollection();
                if (context.IsEditable)
                    list.Add(context.GetNextActionID(), "Settings", "ModuleSettings.Action", "", "", Globals.NavigateURL(TabId, "Module", "ModuleId=" + module.ModuleID), false, Security.SecurityAccessLevel.Edit, true, false);
                if (context.IsEditable && Portable(module) != null)
                {
                    list.Add(context.GetNextActionID(), "Import Content", "ImportModule.Action", "", "", Globals.NavigateURL(TabId, "ImportModule", "moduleid=" + module.ModuleID), false, Security.SecurityAccessLevel.Edit, true, false);
                    list.Add(context.GetNextActionID(), "Export Content", "ExportModule.Action", "", "", Globals.NavigateURL(TabId, "ExportModule", "moduleid=" + module.ModuleID), false, Security.SecurityAccessLevel.Edit, true, false);
                }
                var links = list.Allowed(context).Where(a => !string.IsNullOrEmpty(a.Url))
                    .Select(a => "<li><a href=\"" + HttpUtility.HtmlAttributeEncode(a.Url) + "\"" + (a.NewWindow ? " target=\"_blank\"" : "") + ">" + HttpUtility.HtmlEncode(a.Title) + "</a></li>");
                Add(actions, "<ul class=\"dnnActions\">" + string.Concat(links) + "</ul>");
            };
        }

        private void ShowModuleSettings()
        {
            var module = RequestedModule();
            if (module == null) { Add(ContentPane, "<p>No module for this control.</p>"); return; }
            if (!new ModuleInstanceContext { Configuration = module }.IsEditable) { Denied(); return; }
            var container = new Panel { CssClass = "DnnModule DnnModule-" + module.ModuleID };
            _settingsControl = LoadModuleControl(module, "Settings", container) as ModuleSettingsBase;
            if (_settingsControl == null) return;
            container.Controls.Add(_settingsControl);
            var update = new LinkButton { ID = "cmdUpdate", Text = "Update", CssClass = "CommandButton" };
            update.Click += (sender, e) =>
            {
                _settingsControl.UpdateSettings();
                Response.Redirect(Globals.NavigateURL(TabId), true);
            };
            container.Controls.Add(update);
            Add(container, " <a class=\"CommandButton\" href=\"" + Globals.NavigateURL(TabId) + "\">Cancel</a>");
        }

        // The module's business controller (DesktopModules.BusinessControllerClass) where it is IPortable.
        private static IPortable Portable(ModuleInfo module)
        {
            var name = module.DesktopModule.BusinessControllerClass;
            return string.IsNullOrEmpty(name) ? null : Reflection.CreateObject(name, name) as IPortable;
        }

        // Export: <content type="(module name, letters and digits)" version="(installed)">(ExportModule)</content>
        // in a box to copy. Import: such a text, pasted, of the same type goes to ImportModule as DNN hands it.
        private void ShowContent(bool import)
        {
            var module = RequestedModule();
            if (module == null) { Add(ContentPane, "<p>No module for this control.</p>"); return; }
            if (!new ModuleInstanceContext { Configuration = module }.IsEditable) { Denied(); return; }
            var portable = Portable(module);
            if (portable == null) { Add(ContentPane, "<p>The module has no content to export or import.</p>"); return; }
            var type = Regex.Replace(module.DesktopModule.ModuleName, "[^A-Za-z0-9]", "");
            var panel = new Panel { CssClass = "DnnModule DnnModule-" + module.ModuleID };
            var content = new TextBox { ID = "txtContent", TextMode = TextBoxMode.MultiLine, Rows = 20, Columns = 100 };
            var message = new Label { CssClass = "NormalRed" };
            Add(panel, "<h2 class=\"Head\">" + (import ? "Import Content" : "Export Content") + ": " + HttpUtility.HtmlEncode(module.ModuleTitle) + "</h2><p>");
            panel.Controls.Add(content);
            Add(panel, "</p>");
            if (import)
            {
                var cmdImport = new LinkButton { ID = "cmdImport", Text = "Import", CssClass = "CommandButton" };
                cmdImport.Click += (sender, e) =>
                {
                    var document = new XmlDocument();
                    try { document.LoadXml(content.Text.Trim()); }
                    catch (XmlException) { message.Text = "The text is not an export of a module's content."; return; }
                    if (document.DocumentElement.Name != "content" || document.DocumentElement.GetAttribute("type") != type)
                    {
                        message.Text = "The text is not an export of this module's content (" + HttpUtility.HtmlEncode(type) + ").";
                        return;
                    }
                    portable.ImportModule(module.ModuleID, document.DocumentElement.InnerXml, document.DocumentElement.GetAttribute("version"), CurrentUser.UserID);
                    Response.Redirect(Globals.NavigateURL(module.TabID), true);
                };
                panel.Controls.Add(cmdImport);
            }
            else if (!IsPostBack)
                content.Text = "<?xml version=\"1.0\" encoding=\"utf-8\" ?><content type=\"" + type + "\" version=\"" + module.DesktopModule.Version + "\">" + portable.ExportModule(module.ModuleID) + "</content>";
            Add(panel, " <a class=\"CommandButton\" href=\"" + Globals.NavigateURL(TabId) + "\">Cancel</a> ");
            panel.Controls.Add(message);
            ContentPane.Controls.Add(panel);
        }

        // Only a local address (one path on this site) is a place to return to after signing in.
        private string ReturnUrl()
        {
            var url = Request.QueryString["returnurl"] ?? Request.QueryString["ReturnUrl"];
            return !string.IsNullOrEmpty(url) && url.StartsWith("/") && !url.StartsWith("//") ? url : Globals.NavigateURL(TabId);
        }

        private void ShowLogin()
        {
            var panel = new Panel { CssClass = "dnnLogin", DefaultButton = "cmdLogin" };
            var username = new TextBox { ID = "txtUsername" };
            var password = new TextBox { ID = "txtPassword", TextMode = TextBoxMode.Password };
            var login = new Button { ID = "cmdLogin", Text = "Sign in" };
            var message = new Label { CssClass = "NormalRed" };
            login.Click += (sender, e) =>
            {
                var status = UserLoginStatus.LOGIN_FAILURE;
                var user = UserController.ValidateUser(_portal.PortalId, username.Text, password.Text, "", _portal.PortalName, Request.UserHostAddress, ref status);
                if (user == null)
                {
                    message.Text = status == UserLoginStatus.LOGIN_FAILURE ? "Wrong user name or password." : "This account may not sign in (" + status + ").";
                    return;
                }
                UserController.UserLogin(_portal.PortalId, user, _portal.PortalName, Request.UserHostAddress, false);
                Response.Redirect(ReturnUrl(), true);
            };
            Add(panel, "<h2 class=\"Head\">Sign in</h2><p><label for=\"txtUsername\">User name</label> ");
            panel.Controls.Add(username);
            Add(panel, "</p><p><label for=\"txtPassword\">Password</label> ");
            panel.Controls.Add(password);
            Add(panel, "</p><p>");
            panel.Controls.Add(login);
            Add(panel, "</p>");
            panel.Controls.Add(message);
            ContentPane.Controls.Add(panel);
        }

        // dbo.Schedule with each task's last run; "Run now" runs the task in this request.
        private void ShowSchedule()
        {
            if (!CurrentUser.IsSuperUser) { Denied(); return; }
            var table = Db.Table("SELECT s.*, h.EndDate AS LastEnd, h.Succeeded AS LastSucceeded, h.LogNotes AS LastNotes FROM dbo.Schedule s" +
                                 " LEFT JOIN LATERAL (SELECT * FROM dbo.ScheduleHistory x WHERE x.ScheduleID = s.ScheduleID ORDER BY x.StartDate DESC LIMIT 1) h ON true" +
                                 " ORDER BY s.ScheduleID");
            var panel = new Panel { CssClass = "dnnSchedule" };
            Add(panel, "<h2 class=\"Head\">Schedule</h2><table class=\"dnnGrid\"><tr><th>Task</th><th>Every</th><th>Enabled</th><th>Next start</th><th>Last run</th><th></th></tr>");
            foreach (DataRow row in table.Rows)
            {
                var id = Db.Int(row, "ScheduleID");
                var lastEnd = Db.Date(row, "LastEnd");
                var notes = HttpUtility.HtmlEncode(Db.Str(row, "LastNotes")).Replace("&lt;br /&gt;", "<br />");
                Add(panel, "<tr><td>" + HttpUtility.HtmlEncode(Db.Str(row, "FriendlyName")) + "<br /><small>" + HttpUtility.HtmlEncode(Db.Str(row, "TypeFullName")) + "</small></td>" +
                           "<td>" + Db.Int(row, "TimeLapse") + " " + HttpUtility.HtmlEncode(Db.Str(row, "TimeLapseMeasurement")) + "</td>" +
                           "<td>" + (Db.Bool(row, "Enabled") ? "yes" : "no") + "</td><td>" + Db.Date(row, "NextStart").ToString("g") + "</td>" +
                           "<td>" + (lastEnd == DateTime.MinValue ? "" : lastEnd.ToString("g") + (Db.Bool(row, "LastSucceeded") ? " succeeded" : " failed") + "<br /><small>" + notes + "</small>") + "</td><td>");
                var run = new LinkButton { ID = "cmdRun" + id, Text = "Run now", CommandArgument = id.ToString(), CssClass = "CommandButton" };
                run.Click += (sender, e) =>
                {
                    SchedulingProvider.RunScheduleItem(id, Db.Str(row, "TypeFullName"), Db.Int(row, "TimeLapse"), Db.Str(row, "TimeLapseMeasurement"));
                    Response.Redirect(Request.RawUrl, true);
                };
                panel.Controls.Add(run);
                Add(panel, "</td></tr>");
            }
            Add(panel, "</table>");
            ContentPane.Controls.Add(panel);
        }
    }
}
