// Stand-in for DotNetNuke.Services.Install.Install, the DNN host's ~/Install/Install.aspx, in the one mode
// the module calls (the language-pack installer, 004 Services/Localization/LanguagePacks.vb):
// mode=installresources installs the resource packs waiting in ~/Install/Language (ResourcePack.*.zip, the
// resource files named by their path from the site root) and deletes each pack once it is installed.
using System;
using System.IO;
using System.IO.Compression;
using System.Web;
using System.Web.UI;
using DotNetNuke.Common;

namespace DotNetNuke.Services.Install
{
    public class Install : Page
    {
        protected override void Render(HtmlTextWriter writer)
        {
            if (!string.Equals(Request.QueryString["mode"], "installresources", StringComparison.OrdinalIgnoreCase))
            {
                writer.Write("<p>Nothing to install in this mode.</p>");
                return;
            }
            writer.Write("<h1>Installing Resources</h1>");
            var root = Path.GetFullPath(Globals.ApplicationMapPath) + Path.DirectorySeparatorChar;
            var packs = Path.Combine(root, "Install", "Language");
            foreach (var pack in Directory.Exists(packs) ? Directory.GetFiles(packs, "ResourcePack.*.zip") : new string[0])
            {
                writer.Write("<p>Installing " + HttpUtility.HtmlEncode(Path.GetFileName(pack)) + "</p>");
                try
                {
                    using (var zip = ZipFile.OpenRead(pack))
                        foreach (var entry in zip.Entries)
                        {
                            var target = Path.GetFullPath(Path.Combine(root, entry.FullName.Replace('\\', '/')));
                            if (!entry.Name.EndsWith(".resx", StringComparison.OrdinalIgnoreCase) || !target.StartsWith(root)) continue;
                            Directory.CreateDirectory(Path.GetDirectoryName(target));
                            entry.ExtractToFile(target, true);
                            writer.Write("<p>&nbsp;&nbsp;" + HttpUtility.HtmlEncode(entry.FullName) + "</p>");
                        }
                    File.Delete(pack);
                }
                catch (Exception e)
                {
                    writer.Write("<p class=\"NormalRed\">" + HttpUtility.HtmlEncode(e.Message) + "</p>");
                }
            }
            writer.Write("<h2>Installation Complete</h2>");
        }
    }
}
