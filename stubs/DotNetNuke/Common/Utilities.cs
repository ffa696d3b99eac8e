// Stand-in for DotNetNuke.Common.Utilities (DNN host): Null values, CBO object filling, web.config access,
// the data cache, HTML/XML helpers; only the members the module calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.IO;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Xml;
using System.Linq;
using DotNetNuke.Entities.Modules;

namespace DotNetNuke.Common.Utilities
{
    public static class Null
    {
        public static int NullInteger => -1;
        public static string NullString => "";
        public static DateTime NullDate => DateTime.MinValue;
        public static float NullSingle => float.MinValue;
        public static double NullDouble => double.MinValue;
        public static decimal NullDecimal => decimal.MinValue;
        public static short NullShort => -1;
        public static bool NullBoolean => false;
        public static Guid NullGuid => Guid.Empty;

        private static object NullFor(object field)
        {
            switch (field)
            {
                case int _: return NullInteger;
                case short _: return NullShort;
                case long _: return (long)NullInteger;
                case float _: return NullSingle;
                case double _: return NullDouble;
                case decimal _: return NullDecimal;
                case DateTime _: return NullDate;
                case string _: return NullString;
                case bool _: return NullBoolean;
                case Guid _: return NullGuid;
                default: return null;
            }
        }

        // A database NULL becomes the null value of the field's type; anything else passes through.
        public static object SetNull(object value, object field)
        {
            return value == null || value is DBNull ? NullFor(field) : value;
        }

        // A field holding its type's null value becomes the given database null.
        public static object GetNull(object field, object dbNull)
        {
            if (field == null || field is DBNull) return dbNull;
            var nullValue = NullFor(field);
            return nullValue != null && nullValue.Equals(field) ? dbNull : field;
        }
    }

    public static class CBO
    {
        private static void Fill(object target, IDataRecord record)
        {
            if (target is IHydratable hydratable) { hydratable.Fill((IDataReader)record); return; }
            var type = target.GetType();
            for (int i = 0; i < record.FieldCount; i++)
            {
                var property = type.GetProperty(record.GetName(i), BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
                if (property == null || !property.CanWrite) continue;
                var value = record.GetValue(i);
                // Here a NULL column leaves the property at the value the new object already
                // holds. DotNetNuke's own CBO instead sets the property to the Null value of its
                // type (Null.SetNull) when a column is NULL.
                if (value is DBNull) continue;
                var propertyType = Nullable.GetUnderlyingType(property.PropertyType) ?? property.PropertyType;
                property.SetValue(target, propertyType.IsEnum ? Enum.ToObject(propertyType, value) : Convert.ChangeType(value, propertyType), null);
            }
        }

        private static object Create(Type type, IDataReader reader)
        {
            var item = Activator.CreateInstance(type);
            Fill(item, reader);
            return item;
        }

        public static T FillObject<T>(IDataReader reader)
        {
            try
            {
                return reader.Read() ? (T)Create(typeof(T), reader) : default(T);
            }
            finally { reader.Close(); }
        }

        public static ArrayList FillCollection(IDataReader reader, Type type)
        {
            var list = new ArrayList();
            try { while (reader.Read()) list.Add(Create(type, reader)); }
            finally { reader.Close(); }
            return list;
        }

        public static List<T> FillCollection<T>(IDataReader reader)
        {
            var list = new List<T>();
            try { while (reader.Read()) list.Add((T)Create(typeof(T), reader)); }
            finally { reader.Close(); }
            return list;
        }
    }

    public class Config
    {
        // The application's configuration file: web.config in a web application, the app.config otherwise.
        private static string ConfigFile
        {
            get
            {
                if (Globals.IsHosted) return Path.Combine(Globals.ApplicationMapPath, "web.config");
                return AppDomain.CurrentDomain.SetupInformation.ConfigurationFile;
            }
        }

        public static XmlDocument Load()
        {
            var doc = new XmlDocument();
            doc.Load(ConfigFile);
            return doc;
        }

        // A document that changes nothing is not written: a write makes ASP.NET end the application, and
        // under Mono that ends a request still running in it (the caller's) without an answer.
        public static void Save(XmlDocument config)
        {
            if (File.Exists(ConfigFile) && Load().OuterXml == config.OuterXml) return;
            config.Save(ConfigFile);
        }

        // The connection string named by the data provider (connectionStringName, SiteSqlServer by default).
        public static string GetConnectionString()
        {
            string name = "SiteSqlServer";
            var data = Framework.Providers.ProviderConfiguration.GetProviderConfiguration("data");
            if (data != null && data.Providers[data.DefaultProvider] is Framework.Providers.Provider provider
                && !string.IsNullOrEmpty(provider.Attributes["connectionStringName"]))
                name = provider.Attributes["connectionStringName"];
            var setting = ConfigurationManager.ConnectionStrings[name];
            return setting == null ? "" : setting.ConnectionString;
        }

        // Hex text <-> bytes, as machine keys are written in web.config.
        public static class HexCoder
        {
            public static byte[] GetBytes(string hex)
            {
                var bytes = new byte[hex.Length / 2];
                for (int i = 0; i < bytes.Length; i++) bytes[i] = Convert.ToByte(hex.Substring(i * 2, 2), 16);
                return bytes;
            }

            public static string ToString(byte[] bytes)
            {
                var text = new StringBuilder(bytes.Length * 2);
                foreach (var b in bytes) text.Append(b.ToString("X2"));
                return text.ToString();
            }
        }
    }

    // The web application's cache (HttpRuntime.Cache) in a web host, the process's MemoryCache otherwise.
    public static class DataCache
    {
        private static System.Runtime.Caching.MemoryCache Memory => System.Runtime.Caching.MemoryCache.Default;

        public static object GetCache(string key)
        {
            return Globals.IsHosted ? HttpRuntime.Cache[key] : Memory.Get(key);
        }

        public static void SetCache(string key, object value)
        {
            SetCache(key, value, null);
        }

        public static void SetCache(string key, object value, Services.Cache.DNNCacheDependency dependency)
        {
            if (value == null) { RemoveCache(key); return; }
            if (Globals.IsHosted)
                HttpRuntime.Cache.Insert(key, value, dependency?.SystemCacheDependency);
            else
                Memory.Set(key, value, DateTimeOffset.MaxValue);
        }

        public static void RemoveCache(string key)
        {
            if (Globals.IsHosted) HttpRuntime.Cache.Remove(key);
            else Memory.Remove(key);
        }

        public static void ClearCache()
        {
            ClearCache("");
        }

        // Removes every entry whose key starts with the prefix (all entries for an empty prefix).
        public static void ClearCache(string cachePrefix)
        {
            var keys = new List<string>();
            if (Globals.IsHosted)
                foreach (DictionaryEntry entry in HttpRuntime.Cache) keys.Add((string)entry.Key);
            else
                foreach (var entry in Memory) keys.Add(entry.Key);
            foreach (var key in keys.Where(k => k.StartsWith(cachePrefix ?? "", StringComparison.Ordinal))) RemoveCache(key);
        }
    }

    public static class HtmlUtils
    {
        private static readonly Regex WhiteSpace = new Regex(@"\s+", RegexOptions.Compiled);
        private static readonly Regex Tag = new Regex(@"</?[a-z][a-z0-9]*(\s[^>]*)?/?>", RegexOptions.IgnoreCase | RegexOptions.Compiled);

        // Collapses runs of white space to one space (retainSpace) or removes them.
        public static string StripWhiteSpace(string html, bool retainSpace)
        {
            if (string.IsNullOrEmpty(html)) return html ?? "";
            return WhiteSpace.Replace(html, retainSpace ? " " : "");
        }

        public static bool IsHtml(string text)
        {
            return !string.IsNullOrEmpty(text) && Tag.IsMatch(text);
        }
    }

    public static class XmlUtils
    {
        public static string XMLEncode(string value)
        {
            if (string.IsNullOrEmpty(value)) return "";
            return value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("\"", "&quot;").Replace("'", "&apos;");
        }
    }
}
