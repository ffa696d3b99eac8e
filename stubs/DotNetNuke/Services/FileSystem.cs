// Stand-in for DotNetNuke.Services.FileSystem (DNN host): the folder provider base a module's storage plugs
// into, folder mappings with their settings (dbo.FolderMappings/FolderMappingsSettings), file/folder
// descriptions; only the members the module calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using DotNetNuke.ComponentModel;
using DotNetNuke.Data;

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

    public class FolderMappingInfo
    {
        private Hashtable _settings;

        public int FolderMappingID { get; set; } = -1;
        public int PortalID { get; set; } = -1;
        public string MappingName { get; set; } = "";
        public string FolderProviderType { get; set; } = "";

        public Hashtable FolderMappingSettings
        {
            get
            {
                if (_settings != null) return _settings;
                _settings = new Hashtable(StringComparer.OrdinalIgnoreCase);
                if (FolderMappingID > -1)
                    foreach (DataRow row in Db.Table("SELECT SettingName, SettingValue FROM dbo.FolderMappingsSettings WHERE FolderMappingID = @ID", "@ID", FolderMappingID).Rows)
                        _settings[Db.Str(row, "SettingName")] = Db.Str(row, "SettingValue");
                return _settings;
            }
            set { _settings = value; }
        }
    }

    public interface IFolderMappingController
    {
        FolderMappingInfo GetFolderMapping(int folderMappingID);
        void UpdateFolderMapping(FolderMappingInfo objFolderMapping);
    }

    public class FolderMappingController : ComponentBase<IFolderMappingController, FolderMappingController>, IFolderMappingController
    {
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
                Db.Execute("INSERT INTO dbo.FolderMappingsSettings (FolderMappingID, SettingName, SettingValue) VALUES (@ID, @Name, @Value)" +
                           " ON CONFLICT (FolderMappingID, SettingName) DO UPDATE SET SettingValue = EXCLUDED.SettingValue",
                    "@ID", objFolderMapping.FolderMappingID, "@Name", Convert.ToString(setting.Key), "@Value", Convert.ToString(setting.Value));
        }
    }

    // What a folder provider does for the folders of its mappings.
    public abstract class FolderProvider
    {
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

    // The settings panel of a folder mapping: loads and saves the mapping's settings.
    public abstract class FolderMappingSettingsControlBase : System.Web.UI.UserControl
    {
        public abstract void LoadSettings(Hashtable folderMappingSettings);
        public abstract void UpdateSettings(int folderMappingID);
    }
}
