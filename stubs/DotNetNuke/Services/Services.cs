// Stand-in for DotNetNuke.Services.* (DNN host): event log (dbo.EventLog), exception handling, caching
// provider, mail text conversion, the upgrade timer; only the members the module calls.
using System;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.UI;
using DotNetNuke.Data;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Services.Log.EventLog
{
    public class EventLogController
    {
        // Writes one event: its type key, portal, user and a text of name: value lines.
        public void AddLog(string logTypeKey, int portalId, string properties)
        {
            try
            {
                var user = HttpContext.Current == null ? new UserInfo() : UserController.GetCurrentUserInfo();
                Db.Execute("INSERT INTO dbo.EventLog (LogGUID, LogTypeKey, LogUserID, LogUserName, LogPortalID, LogCreateDate, LogServerName, LogProperties)" +
                           " VALUES (@LogGUID, @LogTypeKey, @LogUserID, @LogUserName, @LogPortalID, now(), @LogServerName, @LogProperties)",
                    "@LogGUID", Guid.NewGuid().ToString(), "@LogTypeKey", logTypeKey, "@LogUserID", user.UserID, "@LogUserName", user.Username,
                    "@LogPortalID", portalId, "@LogServerName", Environment.MachineName, "@LogProperties", properties);
            }
            catch (Exception)
            {
                // The event log must never take the caller down (e.g. no database yet).
                System.Diagnostics.Trace.WriteLine(logTypeKey + ": " + properties);
            }
        }
    }
}

namespace DotNetNuke.Services.Exceptions
{
    using DotNetNuke.Services.Log.EventLog;

    public class ModuleLoadException : Exception
    {
        public ModuleLoadException(string message) : base(message) { }
    }

    public class SecurityException : Exception
    {
        public SecurityException(string message) : base(message) { }
    }

    public static class Exceptions
    {
        public static void LogException(Exception exc)
        {
            if (exc == null) return;
            var text = new StringBuilder();
            var request = HttpContext.Current?.Request;
            if (request != null) text.AppendLine("RawURL: " + request.RawUrl);
            for (var e = exc; e != null; e = e.InnerException)
            {
                text.AppendLine("Message: " + e.Message);
                text.AppendLine("Type: " + e.GetType().FullName);
                text.AppendLine("StackTrace: " + e.StackTrace);
            }
            var portalId = -1;
            try { portalId = HttpContext.Current == null ? -1 : PortalSettings.Current?.PortalId ?? -1; }
            catch (Exception) { }
            new EventLogController().AddLog("GENERAL_EXCEPTION", portalId, text.ToString());
        }

        public static void ProcessModuleLoadException(Control ctrl, Exception exc)
        {
            ProcessModuleLoadException("", ctrl, exc, true);
        }

        // Logs the error and shows a message in place of the module's content.
        public static void ProcessModuleLoadException(string friendlyMessage, Control ctrl, Exception exc, bool displayErrorMessage)
        {
            LogException(exc);
            if (!displayErrorMessage || ctrl == null) return;
            var message = string.IsNullOrEmpty(friendlyMessage) ? "An error has occurred." : friendlyMessage;
            var text = "<div class=\"dnnFormMessage dnnFormWarning\">" + HttpUtility.HtmlEncode(message) +
                       (exc == null ? "" : "<br />" + HttpUtility.HtmlEncode(exc.Message)) + "</div>";
            try { ctrl.Controls.Add(new LiteralControl(text)); }
            catch (HttpException) { }
        }
    }
}

namespace DotNetNuke.Services.Cache
{
    public class DNNCacheDependency
    {
        public System.Web.Caching.CacheDependency SystemCacheDependency { get; }

        public DNNCacheDependency(System.Web.Caching.CacheDependency systemCacheDependency)
        {
            SystemCacheDependency = systemCacheDependency;
        }
    }

    public class CachingProvider
    {
        private static readonly CachingProvider _instance = new CachingProvider();

        /// <summary>
        /// This stub always returns the single instance created above, which reads through
        /// DataCache; DNN's CachingProvider.Instance() returns the caching provider configured for
        /// the host, so a provider set up in configuration is never used here.
        /// </summary>
        public static CachingProvider Instance() => _instance;

        public object GetItem(string cacheKey) => Common.Utilities.DataCache.GetCache(cacheKey);
    }
}

namespace DotNetNuke.Services.Mail
{
    public static class Mail
    {
        private static readonly Regex LineBreaks = new Regex(@"<(br|/p|/div|/tr|/li|/h\d)\b[^>]*>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
        private static readonly Regex Hidden = new Regex(@"<(style|script|head)\b[^>]*>.*?</\1\s*>", RegexOptions.IgnoreCase | RegexOptions.Singleline | RegexOptions.Compiled);
        private static readonly Regex Tags = new Regex(@"<[^>]+>", RegexOptions.Compiled);

        // Plain text of an HTML body: line breaks kept, tags dropped, entities decoded.
        public static string ConvertToText(string html)
        {
            if (string.IsNullOrEmpty(html)) return html ?? "";
            var text = Hidden.Replace(html, "");
            text = Regex.Replace(text, @"\r?\n", " ");
            text = LineBreaks.Replace(text, "\r\n");
            text = Tags.Replace(text, "");
            return HttpUtility.HtmlDecode(text).Trim();
        }
    }
}

namespace DotNetNuke.Services.Upgrade
{
    public static class Upgrade
    {
        private static System.Diagnostics.Stopwatch _timer = System.Diagnostics.Stopwatch.StartNew();

        public static void StartTimer() => _timer = System.Diagnostics.Stopwatch.StartNew();

        public static TimeSpan RunTime => _timer.Elapsed;
    }
}
