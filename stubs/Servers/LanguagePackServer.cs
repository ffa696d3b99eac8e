// Stand-in for the language-pack server (DMX_LanguagePackServer; Welnovel.DNN.Modules.DMX.Core/src/Services/Localization/LanguagePacks
// and PackInstaller), a small working replacement serving the packs of a folder, one folder a pack:
// <packs>/<package name>/<locale>/, its files laid out by their path from the site root.
// - POST .../Packs.ashx?cmd=list with the form fields locale and objects (the installed packages, a DataTable
//   as XML): lists the packs it holds for those packages in that locale;
// - GET /packs/<package name>/<locale>.zip: that folder zipped, its files named by their path from the site root.
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Security;
using System.Text;
using System.Xml;

namespace Servers {
    class LanguagePackServer {
        readonly string _packs;

        public LanguagePackServer(string packs) {
            _packs = Path.GetFullPath(packs);
        }

        /// <summary>The pack's folder, or null when there is none (or the names lead outside the pack folder).</summary>
        string PackFolder(string name, string locale) {
            if ((name + locale).Contains("..")) return null;
            var folder = Path.GetFullPath(Path.Combine(_packs, name, locale));
            return folder.StartsWith(_packs + Path.DirectorySeparatorChar) && Directory.Exists(folder) ? folder : null;
        }

        static string Unescape(string text) => Uri.UnescapeDataString(text.Replace('+', ' '));

        public byte[] List(HttpListenerRequest request, out string contentType) {
            string posted;
            using (var reader = new StreamReader(request.InputStream, Encoding.UTF8)) posted = reader.ReadToEnd();
            // Not through HttpUtility: under Mono it puts the web configuration in place of the hosting program's.
            var form = posted.Split('&').Select(field => field.Split(new[] { '=' }, 2))
                .ToLookup(field => Unescape(field[0]), field => field.Length > 1 ? Unescape(field[1]) : "");
            var locale = form["locale"].FirstOrDefault() ?? "";
            var objects = new XmlDocument { XmlResolver = null };
            try {
                objects.LoadXml(form["objects"].FirstOrDefault() ?? "");
            } catch (XmlException) {
                objects = null;
            }
            var list = new StringBuilder("<LanguagePacks>");
            foreach (var obj in objects?.DocumentElement.ChildNodes.OfType<XmlElement>() ?? Enumerable.Empty<XmlElement>()) {
                var fields = obj.ChildNodes.OfType<XmlElement>().ToLookup(f => f.Name.ToLowerInvariant(), f => f.InnerText);
                var name = fields["name"].FirstOrDefault() ?? "";
                var version = fields["version"].FirstOrDefault() ?? "";
                if (PackFolder(name, locale) == null) continue;
                var url = string.Format("http://{0}/packs/{1}/{2}.zip", request.Headers["Host"], Uri.EscapeDataString(name), Uri.EscapeDataString(locale));
                list.AppendFormat("<Object name=\"{0}\"><Pack url=\"{1}\" locale=\"{2}\" version=\"{3}\" /></Object>",
                    SecurityElement.Escape(name), SecurityElement.Escape(url), SecurityElement.Escape(locale), SecurityElement.Escape(version));
            }
            list.Append("</LanguagePacks>");
            contentType = "text/xml; charset=utf-8";
            return Encoding.UTF8.GetBytes(list.ToString());
        }

        /// <summary>GET /packs/name/locale.zip: the pack zipped; null for any other path.</summary>
        public byte[] Pack(string path, out string contentType) {
            contentType = "application/zip";
            var parts = path.Split('/').Select(Uri.UnescapeDataString).ToArray();
            if (parts.Length != 4 || parts[1] != "packs" || !parts[3].EndsWith(".zip")) return null;
            var folder = PackFolder(parts[2], parts[3].Substring(0, parts[3].Length - 4));
            if (folder == null) return null;
            using (var data = new MemoryStream()) {
                using (var zip = new ZipArchive(data, ZipArchiveMode.Create, true)) {
                    foreach (var file in Directory.GetFiles(folder, "*", SearchOption.AllDirectories)) {
                        var entry = zip.CreateEntry(file.Substring(folder.Length + 1).Replace(Path.DirectorySeparatorChar, '/'));
                        using (var to = entry.Open())
                        using (var from = File.OpenRead(file)) from.CopyTo(to);
                    }
                }
                return data.ToArray();
            }
        }
    }
}
