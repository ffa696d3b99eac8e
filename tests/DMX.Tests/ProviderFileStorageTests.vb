Imports System.IO
Imports System.Text
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports Xunit
Imports FileSettings = Welnovel.DNN.Modules.DMX.Services.Storage.FileStorageProvider.ProviderSettings
Imports PortalSettings = Welnovel.DNN.Modules.DMX.Common.Settings.PortalSettings

''' <summary>The file storage provider as the portal's storage provider, under its settings.</summary>
Public Class ProviderFileStorageTests

    Private ReadOnly _portalId As Integer = PortalIdOf("Provider Tests File")

    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test runs with the file provider and
    ''' the graveyard turned on.
    ''' </summary>
    Public Sub New()
        Dim portal As PortalSettings = PortalSettings.GetPortalSettings(_portalId)
        portal.StorageProvider = "FileStorageProvider"
        portal.UseGraveYard = True
        portal.UpdateSettings()
    End Sub

    Private Function Store(ByVal text As String, ByVal name As String) As EntryInfo
        ' The fixed EntryId 900001 is the prefix the graveyard gives this entry's files
        ' ("900001-...").
        Dim entry As New EntryInfo With {.PortalId = _portalId, .EntryId = 900001, .EntryType = "File", .OriginalFileName = name,
                                         .Permissions = New EntryPermissionCollection()}
        Using content As New MemoryStream(Encoding.UTF8.GetBytes(text))
            Assert.True(StorageProvider.Instance(_portalId).StoreFile(entry, content, name))
        End Using
        Return entry
    End Function

    Private Function BaseFolder() As String
        Return Path.Combine(DotNetNuke.Common.Globals.ApplicationMapPath, "Portals", "ProviderTestsFile", "DMX")
    End Function

    <Fact>
    Public Sub StoresUnderTheDatedSubFolderWithTheStorageExtensionRetrievesAndDeletesIntoTheGraveyard()
        Dim settings As FileSettings = FileSettings.GetProviderSettings(_portalId)
        settings.FileDirectory = ""
        ' With this pattern files go into a year folder and then a month folder.
        ' ChangeFileExtensions swaps the file's own extension for .resources.
        settings.SubDirString = "yyyy\MM\"
        settings.ChangeFileExtensions = True
        settings.UpdateSettings()

        Dim entry As EntryInfo = Store("quarterly figures", "report.txt")
        Assert.Equal(1, entry.StorageProviderID)
        ' Entry holds the stored path relative to the base folder, using "/" separators and a
        ' generated name that ends with the storage extension.
        Assert.Matches("^" & Now.ToString("yyyy") & "/" & Now.ToString("MM") & "/file_\d{8}_\d{6}_\w+_\d+\.resources$", entry.Entry)
        Dim stored As String = Path.Combine(BaseFolder(), Now.ToString("yyyy"), Now.ToString("MM"), Path.GetFileName(entry.Entry))
        Assert.True(File.Exists(stored), stored)

        Using reader As New StreamReader(StorageProvider.Instance(_portalId).RetrieveFile(entry))
            Assert.Equal("quarterly figures", reader.ReadToEnd())
        End Using

        Dim graveyard As String = StorageController.GetGraveyardPath(_portalId)
        ' Graveyard files left by earlier runs for this id are removed first, so that
        ' Assert.Single below finds only this deletion.
        For Each f As String In Directory.GetFiles(graveyard, "900001-*")
            File.Delete(f)
        Next
        ' With the graveyard on, deleting moves the content into the graveyard rather than only
        ' removing it.
        StorageProvider.Instance(_portalId).DeleteFile(_portalId, entry)
        Assert.False(File.Exists(stored))
        Dim kept As String = Assert.Single(Directory.GetFiles(graveyard, "900001-*.resources"))
        Assert.Equal("quarterly figures", File.ReadAllText(kept))
        ' A .config file of the same name sits next to the kept content.
        Assert.True(File.Exists(Path.ChangeExtension(kept, ".config")))
    End Sub

    <Fact>
    Public Sub KeepsTheOriginalExtensionInTheBaseFolderWhenTheSettingsSaySo()
        Dim settings As FileSettings = FileSettings.GetProviderSettings(_portalId)
        settings.FileDirectory = ""
        settings.SubDirString = ""
        settings.ChangeFileExtensions = False
        settings.UpdateSettings()

        Dim entry As EntryInfo = Store("minutes", "minutes.odt")
        ' With no sub-folder pattern and no extension change, the name lies directly in the base
        ' folder and keeps .odt.
        Assert.Matches("^file_\d{8}_\d{6}_\w+_\d+\.odt$", entry.Entry)
        Assert.True(File.Exists(Path.Combine(BaseFolder(), entry.Entry)))
        ' The stored file is removed by hand here, because this test never calls DeleteFile.
        File.Delete(Path.Combine(BaseFolder(), entry.Entry))
    End Sub

End Class
