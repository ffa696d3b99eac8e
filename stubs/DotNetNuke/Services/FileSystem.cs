// Stand-in for DotNetNuke.Services.FileSystem (DNN host): the folder provider base a module's storage plugs
// into (providers registered in web.config's <dotnetnuke><folder>), folder mappings with their settings
// (dbo.FolderMappings/FolderMappingsSettings), the folders on them (dbo.Folders), and the folder and file
// managers' calls that list folders and files, read and add files through a folder's provider; only the members
// the module and the host's file page (FilesPage) call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DotNetNuke.ComponentModel;
using DotNetNuke.Data;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Framework;
using DotNetNuke.Framework.Providers;

namespace DotNetNuke.Services.FileSystem
{
    public interface IFolderInfo
    {
        int FolderID { get; }
        int PortalID { get; }
        string FolderPath { get; }
        int FolderMappingID { get; }
    }

    public interface IFileInfo
    {
        int FileId { get; }
        int PortalId { get; }
        string FileName { get; }
        string Folder { get; }
        int FolderId { get; }
        int FolderMappingID { get; }
    }

    // A folder of a portal as dbo.Folders holds it: its path ("Name/Sub/") and the mapping whose provider serves it.
    public class FolderInfo : IFolderInfo
    {
        public int FolderID { get; set; } = -1;
        public int PortalID { get; set; } = -1;
        public string FolderPath { get; set; } = "";
        public int FolderMappingID { get; set; } = -1;
    }

    // A file of a folder as its provider lists it (the stand-in keeps no file records).
    public class FileInfo : IFileInfo
    {
        public int FileId { get; set; } = -1;
        public int PortalId { get; set; } = -1;
        public string FileName { get; set; } = "";
        public string Folder { get; set; } = "";
        public int FolderId { get; set; } = -1;
        public int FolderMappingID { get; set; } = -1;
    }

    public class FolderMappingInfo
    {
        private Hashtable _settings;

        public int FolderMappingID { get; set; } = -1;
        public int PortalID { get; set; } = -1;
        public string MappingName { get; set; } = "";
        public string FolderProviderType { get; set; } = "";

        public Hashtable FolderMappingSettings
        {
            get { return _settings ?? (_settings = ModuleController.ReadSettings("FolderMappingsSettings", "FolderMappingID", FolderMappingID)); }
            set { _settings = value; }
        }
    }

    public interface IFolderMappingController
    {
        int AddFolderMapping(FolderMappingInfo objFolderMapping);
        FolderMappingInfo GetFolderMapping(int folderMappingID);
        void UpdateFolderMapping(FolderMappingInfo objFolderMapping);
    }

    public class FolderMappingController : ComponentBase<IFolderMappingController, FolderMappingController>, IFolderMappingController
    {
        // Stores a new mapping (and its settings); returns its id.
        public int AddFolderMapping(FolderMappingInfo objFolderMapping)
        {
            objFolderMapping.FolderMappingID = Convert.ToInt32(Db.Scalar("INSERT INTO dbo.FolderMappings (PortalID, MappingName, FolderProviderType) VALUES (@Portal, @Name, @Type) RETURNING FolderMappingID",
                "@Portal", objFolderMapping.PortalID, "@Name", objFolderMapping.MappingName, "@Type", objFolderMapping.FolderProviderType));
            UpdateFolderMapping(objFolderMapping);
            return objFolderMapping.FolderMappingID;
        }

        public FolderMappingInfo GetFolderMapping(int folderMappingID)
        {
            return Db.First("SELECT * FROM dbo.FolderMappings WHERE FolderMappingID = @ID",
                r => new FolderMappingInfo
                {
                    FolderMappingID = Db.Int(r, "FolderMappingID"), PortalID = Db.Int(r, "PortalID"),
                    MappingName = Db.Str(r, "MappingName"), FolderProviderType = Db.Str(r, "FolderProviderType"),
                }, "@ID", folderMappingID);
        }

        // Saves the mapping's name, provider and all its settings.
        public void UpdateFolderMapping(FolderMappingInfo objFolderMapping)
        {
            Db.Execute("UPDATE dbo.FolderMappings SET MappingName = @Name, FolderProviderType = @Type WHERE FolderMappingID = @ID",
                "@Name", objFolderMapping.MappingName, "@Type", objFolderMapping.FolderProviderType, "@ID", objFolderMapping.FolderMappingID);
            foreach (DictionaryEntry setting in objFolderMapping.FolderMappingSettings)
                ModuleController.WriteSetting("FolderMappingsSettings", "FolderMappingID", objFolderMapping.FolderMappingID, Convert.ToString(setting.Key), Convert.ToString(setting.Value));
        }
    }

    // What a folder provider does for the folders of its mappings.
    public abstract class FolderProvider
    {
        // A new instance of the provider registered under that name in <dotnetnuke><folder><providers>.
        public static FolderProvider Instance(string friendlyName)
        {
            var provider = ProviderConfiguration.GetProviderConfiguration("folder")?.Providers[friendlyName] as Provider;
            if (provider == null) throw new ArgumentException("No folder provider " + friendlyName + " in <dotnetnuke><folder>");
            return (FolderProvider)Reflection.CreateObject(provider.Type, friendlyName);
        }

        internal static FolderProvider Of(int folderMappingId)
        {
            return Instance(FolderMappingController.Instance.GetFolderMapping(folderMappingId).FolderProviderType);
        }

        public virtual bool IsStorageSecure => false;
        public virtual bool SupportsFileAttributes() => false;
        public virtual FileAttributes? GetFileAttributes(IFileInfo file) => null;
        public virtual void SetFileAttributes(IFileInfo file, FileAttributes fileAttributes) { }

        public abstract string GetFolderProviderIconPath();
        public abstract void AddFile(IFolderInfo folder, string fileName, Stream content);
        public abstract void AddFolder(string folderPath, FolderMappingInfo folderMapping);
        public abstract void DeleteFile(IFileInfo file);
        public abstract void DeleteFolder(IFolderInfo folder);
        public abstract bool FileExists(IFolderInfo folder, string fileName);
        public abstract bool FolderExists(string folderPath, FolderMappingInfo folderMapping);
        public abstract string[] GetFiles(IFolderInfo folder);
        public abstract long GetFileSize(IFileInfo file);
        public abstract Stream GetFileStream(IFileInfo file);
        public abstract Stream GetFileStream(IFolderInfo folder, string fileName);
        public abstract string GetFileUrl(IFileInfo file);
        public abstract DateTime GetLastModificationTime(IFileInfo file);
        public abstract IEnumerable<string> GetSubFolders(string folderPath, FolderMappingInfo folderMapping);
        public abstract bool IsInSync(IFileInfo file);
        public abstract void RenameFile(IFileInfo file, string newFileName);
        public abstract void RenameFolder(IFolderInfo folder, string newFolderName);
        public abstract void UpdateFile(IFileInfo file, Stream content);
        public abstract void UpdateFile(IFolderInfo folder, string fileName, Stream content);
    }

    public interface IFolderManager
    {
        IFolderInfo AddFolder(FolderMappingInfo folderMapping, string folderPath);
        IFolderInfo GetFolder(int portalId, string folderPath);
        IEnumerable<IFolderInfo> GetFolders(int portalId);
        IEnumerable<IFolderInfo> GetFolders(IFolderInfo parentFolder);
        IEnumerable<IFileInfo> GetFiles(IFolderInfo folder);
    }

    // The folders of a portal: each on a mapping, its files those its mapping's provider lists.
    public class FolderManager : ComponentBase<IFolderManager, FolderManager>, IFolderManager
    {
        // "a\b" and "a/b/" both become "a/b/" ("" stays "").
        private static string FolderPath(string folderPath)
        {
            var path = (folderPath ?? "").Replace('\\', '/').Trim('/');
            return path == "" ? "" : path + "/";
        }

        // The provider makes the folder unless it has it already; then the folder is recorded on the mapping.
        public IFolderInfo AddFolder(FolderMappingInfo folderMapping, string folderPath)
        {
            folderPath = FolderPath(folderPath);
            var provider = FolderProvider.Instance(folderMapping.FolderProviderType);
            if (!provider.FolderExists(folderPath, folderMapping)) provider.AddFolder(folderPath, folderMapping);
            Db.Execute("INSERT INTO dbo.Folders (PortalID, FolderPath, FolderMappingID) VALUES (@Portal, @Path, @Mapping)",
                "@Portal", folderMapping.PortalID, "@Path", folderPath, "@Mapping", folderMapping.FolderMappingID);
            return GetFolder(folderMapping.PortalID, folderPath);
        }

        private static FolderInfo Folder(System.Data.DataRow r)
        {
            return new FolderInfo { FolderID = Db.Int(r, "FolderID"), PortalID = Db.Int(r, "PortalID"), FolderPath = Db.Str(r, "FolderPath"), FolderMappingID = Db.Int(r, "FolderMappingID") };
        }

        public IFolderInfo GetFolder(int portalId, string folderPath)
        {
            return Db.First("SELECT * FROM dbo.Folders WHERE PortalID = @Portal AND FolderPath = @Path", Folder, "@Portal", portalId, "@Path", FolderPath(folderPath));
        }

        public IEnumerable<IFolderInfo> GetFolders(int portalId)
        {
            return Db.List("SELECT * FROM dbo.Folders WHERE PortalID = @Portal ORDER BY FolderPath", Folder, "@Portal", portalId);
        }

        // The sub-folders its mapping's provider lists, each recorded on that mapping (as DNN's synchronisation does).
        public IEnumerable<IFolderInfo> GetFolders(IFolderInfo parentFolder)
        {
            var mapping = FolderMappingController.Instance.GetFolderMapping(parentFolder.FolderMappingID);
            return FolderProvider.Instance(mapping.FolderProviderType).GetSubFolders(parentFolder.FolderPath, mapping).Select(path =>
            {
                Db.Execute("INSERT INTO dbo.Folders (PortalID, FolderPath, FolderMappingID) VALUES (@Portal, @Path, @Mapping) ON CONFLICT DO NOTHING",
                    "@Portal", parentFolder.PortalID, "@Path", FolderPath(path), "@Mapping", mapping.FolderMappingID);
                return GetFolder(parentFolder.PortalID, path);
            }).ToList();
        }

        public IEnumerable<IFileInfo> GetFiles(IFolderInfo folder)
        {
            return FolderProvider.Of(folder.FolderMappingID).GetFiles(folder).Select(name => FileManager.File(folder, name)).ToList();
        }
    }

    public interface IFileManager
    {
        IFileInfo AddFile(IFolderInfo folder, string fileName, Stream fileContent);
        Stream GetFileContent(IFileInfo file);
    }

    // The files of a folder, read and added through its mapping's provider.
    public class FileManager : ComponentBase<IFileManager, FileManager>, IFileManager
    {
        internal static IFileInfo File(IFolderInfo folder, string fileName)
        {
            return new FileInfo { PortalId = folder.PortalID, FileName = fileName, Folder = folder.FolderPath, FolderId = folder.FolderID, FolderMappingID = folder.FolderMappingID };
        }

        public IFileInfo AddFile(IFolderInfo folder, string fileName, Stream fileContent)
        {
            FolderProvider.Of(folder.FolderMappingID).AddFile(folder, fileName, fileContent);
            return File(folder, fileName);
        }

        public Stream GetFileContent(IFileInfo file)
        {
            return FolderProvider.Of(file.FolderMappingID).GetFileStream(file);
        }
    }

    // The settings panel of a folder mapping: loads and saves the mapping's settings.
    public abstract class FolderMappingSettingsControlBase : System.Web.UI.UserControl
    {
        public abstract void LoadSettings(Hashtable folderMappingSettings);
        public abstract void UpdateSettings(int folderMappingID);
    }
}
