// Stand-in for DotNetNuke.Services.Localization (DNN host): texts from the module's .resx files under the
// web root (culture file, then neutral-language file, then the neutral .resx), locales of the portal;
// only the members the module calls.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Web.UI.WebControls;
using System.Xml;
using DotNetNuke.Common;
using DotNetNuke.ComponentModel;
using DotNetNuke.Data;
using DotNetNuke.Entities.Portals;

namespace DotNetNuke.Services.Localization
{
    public static class Localization
    {
        public const string LocalResourceDirectory = "App_LocalResources";
        public const string SystemLocale = "en-US";
        public const string ApplicationResourceDirectory = "~/App_GlobalResources";
        public static string SharedResourceFile => ApplicationResourceDirectory + "/SharedResources.resx";

        public static string GetString(string key, string resourceFileRoot)
        {
            return GetString(key, resourceFileRoot, null);
        }

        // The text for key (key + ".Text" when it has no dot) in the language's file; "" when missing.
        public static string GetString(string key, string resourceFileRoot, string language)
        {
            if (string.IsNullOrEmpty(key)) return "";
            if (!key.Contains(".")) key += ".Text";
            return LocalizationProvider.Texts(resourceFileRoot, language).TryGetValue(key, out var text) ? text : "";
        }

        public static string GetExceptionMessage(string key, string defaultValue)
        {
            var text = GetString(key, SharedResourceFile);
            return string.IsNullOrEmpty(text) ? defaultValue : text;
        }

        // Column headers hold resource keys; each becomes GetString(header + ".Header").
        public static void LocalizeDataGrid(ref DataGrid grid, string resourceFile)
        {
            foreach (DataGridColumn column in grid.Columns)
            {
                if (string.IsNullOrEmpty(column.HeaderText)) continue;
                var text = GetString(column.HeaderText + ".Header", resourceFile);
                if (text != "") column.HeaderText = text;
            }
        }
    }

    public interface ILocalizationProvider
    {
        Dictionary<string, string> GetCompiledResourceFile(PortalSettings portalSettings, string resourceFile, string locale);
    }

    public class LocalizationProvider : ComponentBase<ILocalizationProvider, LocalizationProvider>, ILocalizationProvider
    {
        // All texts of a resource file for the locale: the neutral .resx overlaid by the language
        // file (e.g. .de.resx), overlaid by the culture file (e.g. .de-DE.resx).
        public Dictionary<string, string> GetCompiledResourceFile(PortalSettings portalSettings, string resourceFile, string locale)
        {
            return new Dictionary<string, string>(Texts(resourceFile, locale));
        }

        internal static Dictionary<string, string> Texts(string resourceFileRoot, string language)
        {
            if (string.IsNullOrEmpty(language)) language = Thread.CurrentThread.CurrentUICulture.Name;
            var basePath = MapResourceFile(resourceFileRoot ?? "");
            var key = "dnn:resx:" + basePath + "|" + language;
            var files = new List<string> { basePath + ".resx" };
            if (language.Contains("-")) files.Add(basePath + "." + language.Substring(0, language.IndexOf('-')) + ".resx");
            if (language != "") files.Add(basePath + "." + language + ".resx");
            files = files.Distinct().ToList();
            // Kept until one of the files changes (stamp: each file's last write time, 0 when missing).
            var stamp = string.Join("|", files.Select(f => File.Exists(f) ? File.GetLastWriteTimeUtc(f).Ticks : 0));
            if (Common.Utilities.DataCache.GetCache(key) is Tuple<string, Dictionary<string, string>> cached && cached.Item1 == stamp) return cached.Item2;

            var texts = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (var file in files.Where(File.Exists))
            {
                var doc = new XmlDocument();
                doc.Load(file);
                foreach (XmlElement data in doc.SelectNodes("/root/data"))
                    texts[data.GetAttribute("name")] = data.SelectSingleNode("value")?.InnerText ?? "";
            }
            // The host's shared texts (DNN ships them in App_GlobalResources, which Mono cannot compile
            // here): the names of its pseudo roles, unless a file gives them.
            if (resourceFileRoot == Localization.SharedResourceFile)
                foreach (var pair in new[] { ("AllUsers.Text", Globals.glbRoleAllUsersName), ("UnauthenticatedUsers.Text", Globals.glbRoleUnauthUserName) })
                    if (!texts.ContainsKey(pair.Item1)) texts[pair.Item1] = pair.Item2;
            Common.Utilities.DataCache.SetCache(key, Tuple.Create(stamp, texts));
            return texts;
        }

        // The resource file under the web root, without ".resx": a root ending ".resx" names the file,
        // one ending ".ascx"/".aspx" gets ".resx", any other gets ".ascx.resx". The root may start with
        // "~/", "/" (the application path) or neither.
        private static string MapResourceFile(string resourceFileRoot)
        {
            var path = resourceFileRoot.Replace('\\', '/');
            if (path.EndsWith(".resx", StringComparison.OrdinalIgnoreCase)) path = path.Substring(0, path.Length - 5);
            else if (!path.EndsWith(".ascx", StringComparison.OrdinalIgnoreCase) && !path.EndsWith(".aspx", StringComparison.OrdinalIgnoreCase)) path += ".ascx";
            if (path.StartsWith("~")) path = path.Substring(1);
            var appPath = Globals.ApplicationPath;
            if (appPath != "" && path.StartsWith(appPath + "/", StringComparison.OrdinalIgnoreCase)) path = path.Substring(appPath.Length);
            return Path.Combine(Globals.ApplicationMapPath, path.TrimStart('/').Replace('/', Path.DirectorySeparatorChar));
        }
    }

    public class Locale
    {
        public string Code { get; set; } = "";
        public string Text { get; set; } = "";
    }

    public class LocaleCollection : NameObjectCollectionBase
    {
        public void Add(string key, object value) => BaseAdd(key, value);
        public object this[string key] => BaseGet(key);
    }

    public class LocaleController
    {
        public static LocaleController Instance { get; } = new LocaleController();

        // The portal's languages (dbo.PortalLanguages), or the portal's default language when none is listed.
        public Dictionary<string, Locale> GetLocales(int portalID)
        {
            var locales = new Dictionary<string, Locale>(StringComparer.OrdinalIgnoreCase);
            foreach (var code in Db.List("SELECT CultureCode FROM dbo.PortalLanguages WHERE PortalID = @PortalID ORDER BY CultureCode", r => Db.Str(r, "CultureCode"), "@PortalID", portalID))
                locales[code] = NewLocale(code);
            if (locales.Count == 0)
            {
                var portal = new PortalController().GetPortal(portalID);
                var code = string.IsNullOrEmpty(portal?.DefaultLanguage) ? Localization.SystemLocale : portal.DefaultLanguage;
                locales[code] = NewLocale(code);
            }
            return locales;
        }

        private static Locale NewLocale(string code)
        {
            return new Locale { Code = code, Text = CultureInfo.GetCultureInfo(code).NativeName };
        }
    }
}
