// Stand-in for DotNetNuke.Services.Install.Install, the DNN host's ~/Install/Install.aspx, in the one mode
// the module calls (the language-pack installer, Welnovel.DNN.Modules.DMX.Core/src/Services/Localization/LanguagePacks.vb):
// mode=installresources installs the resource packs waiting in ~/Install/Language (ResourcePack.*.zip, the
// resource files named by their path from the site root) and deletes each pack once it is installed.
// ModuleInstaller (named in web.config's modules): DNN's module installer at the application's start.
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Xml;
using DotNetNuke.Common;
using DotNetNuke.Data;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Framework;
using DotNetNuke.Services.Log.EventLog;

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

    // On the application's first request, installs each desktop module whose manifest (.dnn in its
    // folder) has a package version above the installed one (DesktopModules.Version, empty before the
    // first install): the business controller's UpgradeModule (IUpgradeable) runs for each version of the
    // manifest's upgradeVersionsList above the installed one, each logged (MODULE_UPDATED) and recorded
    // once done (a step that rewrites web.config restarts the application: the next start goes on from
    // there); then the package's version is recorded (DesktopModules and Packages), so a later start does
    // nothing.
    public class ModuleInstaller : IHttpModule
    {
        private static readonly object Lock = new object();
        private static bool _done;

        public void Init(HttpApplication context)
        {
            context.BeginRequest += (sender, e) => { lock (Lock) if (!_done) { _done = true; InstallModules(); } };
        }

        public void Dispose()
        {
        }

        private static Version Parse(string version) => Version.TryParse(version, out var v) ? v : new Version(0, 0, 0);

        private static void InstallModules()
        {
            foreach (var module in DesktopModuleController.GetDesktopModules(-1).Values)
            {
                var folder = Path.Combine(Globals.ApplicationMapPath, "DesktopModules", module.FolderName);
                foreach (var file in Directory.Exists(folder) ? Directory.GetFiles(folder, "*.dnn") : new string[0])
                {
                    var manifest = new XmlDocument();
                    manifest.Load(file);
                    foreach (XmlElement package in manifest.SelectNodes("//package"))
                    {
                        var version = package.GetAttribute("version");
                        var installed = Parse(module.Version);
                        if (package.SelectSingleNode(".//desktopModule/moduleName")?.InnerText != module.ModuleName || Parse(version) <= installed) continue;
                        var list = package.SelectSingleNode(".//eventMessage[processorCommand='UpgradeModule']/attributes/upgradeVersionsList")?.InnerText ?? "";
                        var upgradeable = string.IsNullOrEmpty(module.BusinessControllerClass) ? null : Reflection.CreateObject(module.BusinessControllerClass, module.BusinessControllerClass) as IUpgradeable;
                        foreach (var step in list.Split(',').Select(v => v.Trim()).Where(v => Parse(v) > installed && Parse(v) <= Parse(version)))
                        {
                            if (upgradeable != null)
                                new EventLogController().AddLog("MODULE_UPDATED", -1, "Module Upgraded: " + module.BusinessControllerClass + "\nVersion: " + step + "\nResults: " + upgradeable.UpgradeModule(step));
                            SetVersion(module, package.GetAttribute("name"), step);
                        }
                        SetVersion(module, package.GetAttribute("name"), version);
                    }
                }
            }
        }

        private static void SetVersion(DesktopModuleInfo module, string packageName, string version)
        {
            Db.Execute("UPDATE dbo.DesktopModules SET Version = @Version WHERE DesktopModuleID = @ID", "@Version", version, "@ID", module.DesktopModuleID);
            Db.Execute("UPDATE dbo.Packages SET Version = @Version WHERE Name = @Name", "@Version", version, "@Name", packageName);
        }
    }
}
