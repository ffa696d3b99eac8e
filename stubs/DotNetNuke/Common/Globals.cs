// Stand-in for DotNetNuke.Common (DNN host): Globals (paths, URLs of the host's pages, data reader
// conversion), Requires and HttpContextSource; only the members the module calls.
using System;
using System.Configuration;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Security.Roles;

namespace DotNetNuke.Common
{
    public static class Globals
    {
        public const string glbRoleAllUsers = "-1";
        public const string glbRoleSuperUser = "-2";
        public const string glbRoleUnauthUser = "-3";
        public const string glbRoleAllUsersName = "All Users";
        public const string glbRoleSuperUserName = "Superuser";
        public const string glbRoleUnauthUserName = "Unauthenticated Users";
        public const string glbDefaultPage = "Default.aspx";

        // Names that carry a second extension after a semicolon (e.g. "x.aspx;.jpg").
        public static readonly Regex FileExtensionRegex = new Regex(@"\.[^.;]*;", RegexOptions.IgnoreCase | RegexOptions.Compiled);

        private static string _applicationMapPath;

        // Inside an ASP.NET host. Outside one, HttpRuntime is left alone: under Mono its first touch
        // puts in the web configuration system, and the program's own config sections are lost.
        internal static bool IsHosted => AppDomain.CurrentDomain.GetData(".appPath") != null;

        // The web root on disk: the web application's folder, else the appSetting "ApplicationMapPath",
        // else the program's folder. Tests may set it.
        public static string ApplicationMapPath
        {
            get
            {
                if (_applicationMapPath != null) return _applicationMapPath;
                string path = IsHosted ? HttpRuntime.AppDomainAppPath : null;
                if (string.IsNullOrEmpty(path)) path = ConfigurationManager.AppSettings["ApplicationMapPath"];
                if (string.IsNullOrEmpty(path)) path = AppDomain.CurrentDomain.BaseDirectory;
                return path.TrimEnd('/', '\\');
            }
            set { _applicationMapPath = value?.TrimEnd('/', '\\'); }
        }

        // The application's virtual path without a trailing slash ("" at the site root).
        public static string ApplicationPath
        {
            get
            {
                return IsHosted ? HttpRuntime.AppDomainAppVirtualPath.TrimEnd('/') : "";
            }
        }

        public static string HostMapPath => Path.Combine(ApplicationMapPath, "Portals", "_default") + Path.DirectorySeparatorChar;

        public static string ResolveUrl(string url)
        {
            if (string.IsNullOrEmpty(url)) return url;
            return url.StartsWith("~") ? ApplicationPath + url.Substring(1) : url;
        }

        private static int CurrentTabId()
        {
            var settings = PortalSettings.Current;
            if (settings != null && settings.ActiveTab != null && settings.ActiveTab.TabID > -1) return settings.ActiveTab.TabID;
            var request = HttpContext.Current?.Request;
            return request != null && int.TryParse(request.QueryString["tabid"], out var tabId) ? tabId : -1;
        }

        public static string NavigateURL()
        {
            return NavigateURL(CurrentTabId(), "");
        }

        public static string NavigateURL(int tabID)
        {
            return NavigateURL(tabID, "");
        }

        // The host page's address: ~/Default.aspx?tabid=N[&ctl=Key][&key=value...]
        public static string NavigateURL(int tabID, string controlKey, params string[] additionalParameters)
        {
            // This stub always builds the plain query-string address; DNN's NavigateURL passes the
            // address through the portal's friendly-URL provider when friendly URLs are on, so the
            // real result is usually a path rather than this query string.
            var url = new StringBuilder(ApplicationPath + "/" + glbDefaultPage + "?tabid=" + tabID);
            if (!string.IsNullOrEmpty(controlKey)) url.Append("&ctl=").Append(controlKey);
            if (additionalParameters != null)
                foreach (var parameter in additionalParameters.Where(p => !string.IsNullOrEmpty(p)))
                    url.Append('&').Append(parameter);
            return url.ToString();
        }

        public static DataTable ConvertDataReaderToDataTable(IDataReader reader)
        {
            var table = new DataTable();
            try { table.Load(reader); }
            finally { reader.Close(); }
            return table;
        }

        public static DataSet ConvertDataReaderToDataSet(IDataReader reader)
        {
            var set = new DataSet();
            set.Tables.Add(ConvertDataReaderToDataTable(reader));
            return set;
        }

        public static string GetRoleName(int roleID)
        {
            switch (roleID.ToString())
            {
                case glbRoleAllUsers: return glbRoleAllUsersName;
                case glbRoleUnauthUser: return glbRoleUnauthUserName;
                case glbRoleSuperUser: return glbRoleSuperUserName;
            }
            var settings = PortalSettings.Current;
            var role = new RoleController().GetRoleById(settings == null ? -1 : settings.PortalId, roleID);
            return role == null ? "" : role.RoleName;
        }

        public static string AddHTTP(string url)
        {
            if (string.IsNullOrEmpty(url) || url.StartsWith("mailto:") || url.Contains("://")) return url;
            var secure = HttpContext.Current != null && HttpContext.Current.Request.IsSecureConnection;
            return (secure ? "https://" : "http://") + url;
        }

        // Letters, digits and underscores only, as control ids need.
        public static string CreateValidID(string inputValue)
        {
            var id = Regex.Replace(inputValue ?? "", "[^A-Za-z0-9_]", "_");
            return id.Length > 0 && char.IsDigit(id[0]) ? "_" + id : id;
        }

        // Host name plus the application path, e.g. "localhost:8080/app" (port kept when parsePortNumber).
        public static string GetDomainName(HttpRequest request, bool parsePortNumber)
        {
            var uri = request.Url;
            var domain = uri.Host;
            if (parsePortNumber && !uri.IsDefaultPort) domain += ":" + uri.Port;
            return domain + ApplicationPath;
        }
    }

    public static class Requires
    {
        public static void NotNull(string argName, object argValue)
        {
            if (argValue == null) throw new ArgumentNullException(argName);
        }

        public static void NotNullOrEmpty(string argName, string argValue)
        {
            if (string.IsNullOrEmpty(argValue)) throw new ArgumentException("Argument cannot be null or an empty string", argName);
        }
    }

    public static class HttpContextSource
    {
        /// <summary>
        /// This stub always wraps the live HttpContext (null outside a request) and offers no
        /// RegisterInstance, so unlike DNN's HttpContextSource a test cannot put its own context in
        /// here.
        /// </summary>
        public static HttpContextBase Current => HttpContext.Current == null ? null : new HttpContextWrapper(HttpContext.Current);
    }
}
