' Exposes DMX document entries to the DNN file system as a folder provider: a folder mapping
' stores a root entry id, and DNN folder paths are resolved below that root to DMX folder and file
' entries. Each public operation first calls LoadAndCheckSettings to cache the mapping, its
' settings and the portal id. It then strips the mapping name from the path with CleanFolderPath
' and looks up the entry in the thread locale captured when the instance was built. Add, edit and
' delete calls check the current DMX user's permission before delegating to API, EntriesController
' or StorageController. DMXFolderSettings reads and persists the root entry id under the "EntryId"
' key of the mapping's settings hashtable.
Imports System.IO.Compression
Imports System.Threading
Imports System.Web.UI

Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Services

Imports DotNetNuke.Common
Imports DotNetNuke.ComponentModel
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.FileSystem


Namespace Integration.FolderProvider
    Public Class DMXFolderProvider
        Inherits DotNetNuke.Services.FileSystem.FolderProvider

        ''' <summary>
        ''' Filled by LoadAndCheckSettings; its EntryId is the root entry every path is resolved
        ''' from, so any member reading Settings must run after LoadAndCheckSettings or it meets
        ''' Nothing.
        ''' </summary>
        Private Property Settings As DMXFolderSettings = Nothing
        ''' <summary>
        ''' Always True; content is read through StorageController and handed out through the
        ''' download URL built in GetFileUrl, not through a physical path.
        ''' </summary>
        Public Overrides ReadOnly Property IsStorageSecure As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Cached with the mapping; GetEntry(String) and GetEntryId use it instead of a portal id
        ''' from their argument.
        ''' </summary>
        Private Property PortalId As Integer = -1
        Private Property RootEntry As EntryInfo = Nothing
        ''' <summary>
        ''' The mapping the cached settings belong to; CleanFolderPath strips its MappingName, and
        ''' LoadAndCheckSettings compares its FolderMappingID to decide whether to reload.
        ''' </summary>
        Private Property Mapping As FolderMappingInfo = Nothing
        Private _user As DMXUser
        ''' <summary>
        ''' Captured once by the field initializer when the provider is created, so later calls keep
        ''' this culture even if the current thread's UI culture has changed since.
        ''' </summary>
        Dim _threadLocale As String = Thread.CurrentThread.CurrentUICulture.Name
        Dim _portalLocale As String

        Public Overrides Function GetFolderProviderIconPath() As String
            Return DotNetNuke.Common.Globals.ResolveUrl("~/DesktopModules/Welnovel/DMX/images/16/dmx.png")
        End Function

        ''' <summary>
        ''' Built from the current DNN user on first access and then reused for the life of the
        ''' instance; later permission checks all use this user's id.
        ''' </summary>
        Public ReadOnly Property User As DMXUser
            Get
                If _user Is Nothing Then
                    _user = New DMXUser(DotNetNuke.Framework.ServiceLocator(Of IUserController, UserController).Instance.GetCurrentUserInfo())
                End If
                Return _user
            End Get
        End Property

        Public ReadOnly Property ThreadLocale As String
            Get
                Return _threadLocale
            End Get
        End Property
        ''' <summary>
        ''' Read lazily from PortalSettings.Current, so the first access needs a current portal
        ''' context; RenameFolder compares it with ThreadLocale.
        ''' </summary>
        Public ReadOnly Property PortalLocale As String
            Get
                If _portalLocale Is Nothing Then
                    _portalLocale = PortalSettings.Current.DefaultLanguage
                End If
                Return _portalLocale
            End Get
        End Property

        'Overriden FolderProvider Methods ' for interface info look at FileProvider in the dnn core.

        Public Overrides Sub AddFile(folder As IFolderInfo, fileName As String, content As IO.Stream)
            Requires.NotNull("folder", folder)
            Requires.NotNullOrEmpty("fileName", fileName)
            Requires.NotNull("content", content)

            LoadAndCheckSettings(folder)

            ' The folder path is resolved under the mapping root; an empty cleaned path yields the
            ' root entry itself.
            Dim parent = GetEntry(folder)
            Requires.NotNull("folder", parent)

            If parent.CanAdd(User.UserID) Then
                ' The title is the file name without its extension, e.g. "report.pdf" is stored
                ' with title "report".
                API.AddFile(folder.PortalID, parent.EntryId, content, fileName, IO.Path.GetFileNameWithoutExtension(fileName), User, Nothing)
            Else
                Throw New Exception("User not allowed to add to folder")
            End If


        End Sub

        Public Overrides Sub DeleteFile(file As IFileInfo)
            Requires.NotNull("file", file)

            LoadAndCheckSettings(file)
            Dim entry = GetEntry(file)
            Requires.NotNull("file", entry)

            ' Deletion is gated by the edit permission; no separate delete permission is
            ' consulted.
            If entry.CanEdit(User.UserID) Then
                entry.Delete()
            Else
                Throw New Exception("User not allowed to delete file")
            End If

        End Sub

        ''' <summary>
        ''' Looks the name up inside the resolved folder entry in ThreadLocale; GetEntryId expects a
        ''' non-root folder path to resolve to an existing DMX folder.
        ''' </summary>
        Public Overrides Function FileExists(folder As IFolderInfo, fileName As String) As Boolean
            Requires.NotNull("folder", folder)
            Requires.NotNull("fileName", fileName)

            LoadAndCheckSettings(folder)
            'use locale 
            Return API.GetFileInFolder(folder.PortalID, GetEntryId(folder), fileName, ThreadLocale, True) IsNot Nothing

        End Function

        Public Overrides Function GetFiles(folder As IFolderInfo) As String()

            Requires.NotNull("folder", folder)
            LoadAndCheckSettings(folder)

            Dim files = New List(Of String)()

            ' Only file entries are kept, named by OriginalFileName, so collections (subfolders)
            ' never appear in the result.
            For Each entry In API.GetFolderContents(folder.PortalID, GetEntryId(folder), -1, False, ThreadLocale, False, False, False, False, "", 0, -1, -1)
                If entry.IsFile Then
                    files.Add(entry.OriginalFileName)
                End If
            Next

            Return files.ToArray()

        End Function

        Public Overrides Function GetFileSize(file As IFileInfo) As Long
            Requires.NotNull("file", file)

            LoadAndCheckSettings(file)
            Dim entry = GetEntry(file)
            Requires.NotNull("file", entry)

            ' The size comes from the entry's stored metadata; no stream is opened.
            Return entry.FileSize
        End Function

        Public Overrides Function GetFileStream(file As IFileInfo) As IO.Stream
            Requires.NotNull("file", file)

            LoadAndCheckSettings(file)

            Dim fileStream As IO.Stream
            Dim entry = GetEntry(file)
            Requires.NotNull("file", entry)

            ' Collections have no content to retrieve, so only file entries reach
            ' StorageController.
            If entry.IsFile Then
                fileStream = Storage.StorageController.RetrieveFile(entry)
            Else
                Throw New Exception("Not a file")
            End If

            Return fileStream
        End Function

        Public Overrides Function GetFileStream(folder As IFolderInfo, fileName As String) As IO.Stream
            Requires.NotNull("folder", folder)
            Requires.NotNull("fileName", fileName)

            LoadAndCheckSettings(folder)

            Dim fileStream As IO.Stream
            ' The file is found by name inside the resolved folder rather than by full path as
            ' GetEntry(IFileInfo) does.
            Dim entry = API.GetFileInFolder(folder.PortalID, GetEntryId(folder), fileName, ThreadLocale, True)
            Requires.NotNull("entry", entry)

            If entry.IsFile Then
                fileStream = Storage.StorageController.RetrieveFile(entry)
            Else
                Throw New Exception("Not a file")
            End If

            Return fileStream
        End Function

        ''' <summary>
        ''' Produces a link to the DMX download path with the portal and entry id, e.g. portal 0 and
        ''' entry 42 give "{DownloadPath(0)}?PortalId=0&amp;EntryId=42".
        ''' </summary>
        Public Overrides Function GetFileUrl(file As IFileInfo) As String
            Requires.NotNull("file", file)

            LoadAndCheckSettings(file)
            Dim entry = GetEntry(file)
            Requires.NotNull("file", entry)

            'FYI entryID in qs is also in the fileinfo as extensionds. we could grab in JS and get the file info for the page.
            'This will work just like  a regular file download.
            Return $"{Paths.DownloadPath(file.PortalId)}?PortalId={file.PortalId}&EntryId={entry.EntryId}"
        End Function

        Public Overrides Function GetLastModificationTime(file As IFileInfo) As Date
            Requires.NotNull("file", file)

            LoadAndCheckSettings(file)

            Dim entry = GetEntry(file)
            Requires.NotNull("file", entry)

            Return entry.LastModified
        End Function

        ''' <summary>
        ''' Always True; no comparison between DNN's file record and the DMX entry is made.
        ''' </summary>
        Public Overrides Function IsInSync(file As IFileInfo) As Boolean
            Requires.NotNull("file", file)
            Return True
        End Function

        ''' <summary>
        ''' Every call throws.
        ''' </summary>
        Public Overrides Sub RenameFile(file As IFileInfo, newFileName As String)
            Throw New Exception("Not supported")
        End Sub

        Public Overrides Sub UpdateFile(file As IFileInfo, content As IO.Stream)
            Requires.NotNull("file", file)
            Requires.NotNull("content", content)

            LoadAndCheckSettings(file)
            Dim entry = GetEntry(file)
            Requires.NotNull("file", entry)

            ' Edit permission is checked before the lock, and a locked file is rejected even for
            ' users who may edit it. SimplifiedReplace is given the entry's existing
            ' OriginalFileName and Title, so replacing content does not rename the entry.
            If entry.CanEdit(User.UserID) Then
                If Not entry.IsLocked Then
                    EntriesController.SimplifiedReplace(file.PortalId, entry.EntryId, content, entry.OriginalFileName, entry.Title, User, False)
                Else
                    Throw New Exception("File is locked")
                End If
            Else
                Throw New Exception("Not allowed to edit file")
            End If

        End Sub

        Public Overrides Sub UpdateFile(folder As IFolderInfo, fileName As String, content As IO.Stream)
            Requires.NotNull("folder", folder)
            Requires.NotNullOrEmpty("fileName", fileName)
            Requires.NotNull("content", content)

            LoadAndCheckSettings(folder)

            ' Same replace path as the IFileInfo overload, but the entry is located by name within
            ' the folder.
            Dim entry = API.GetFileInFolder(folder.PortalID, GetEntryId(folder), fileName, ThreadLocale, True)
            Requires.NotNull("entry", entry)

            If entry.CanEdit(User.UserID) Then
                If Not entry.IsLocked Then
                    EntriesController.SimplifiedReplace(folder.PortalID, entry.EntryId, content, entry.OriginalFileName, entry.Title, User, False)
                Else
                    Throw New Exception("File is locked")
                End If
            Else
                Throw New Exception("Not allowed to edit file")
            End If

        End Sub

        Public Overrides Sub AddFolder(folderPath As String, folderMapping As FolderMappingInfo)
            Requires.NotNull("folderMapping", folderMapping)

            LoadAndCheckSettings(folderMapping)

            ' After cleaning, the path is relative to the mapping root; an empty result means the
            ' root itself, which already exists, so nothing is added.
            folderPath = CleanFolderPath(folderPath)

            If folderPath <> "" Then

                Dim parentPath = ""
                Dim title = folderPath

                Dim parentId = Settings.EntryId 'entry id of restricted root.
                Dim canAdd = False

                ' Splits at the last slash: "a/b/c" gives parent path "a/b" and title "c", and the
                ' parent is resolved under the root. A slash at index 0 does not count, so a path
                ' only splits when its first segment is non-empty.
                If title.IndexOf("/"c) > 0 Then
                    parentPath = title.Substring(0, title.LastIndexOf("/"c))
                    title = title.Substring(title.LastIndexOf("/"c) + 1)
                    Dim parentFolder = API.GetFolderByPath(folderMapping.PortalID, Settings.EntryId, parentPath, ThreadLocale, False)
                    Requires.NotNull("parentFolder", parentFolder)
                    parentId = parentFolder.EntryId
                    canAdd = parentFolder.CanAdd(User.UserID)
                Else ' restricted root 
                    ' At the root no EntryInfo is loaded here, so ADD is checked directly on the
                    ' root entry id through the permission controller.
                    canAdd = Permissions.EntryPermissionController.HasEntryPermission(folderMapping.PortalID, parentId, DefaultPermissionTypes.ADD, User.UserID)
                End If

                If canAdd Then
                    API.AddFolder(folderMapping.PortalID, parentId, title, User, Nothing)
                Else
                    Throw New Exception("User not allowed to add to folder")
                End If


            End If

        End Sub

        Public Overrides Sub DeleteFolder(folder As IFolderInfo)
            Requires.NotNull("folder", folder)

            LoadAndCheckSettings(folder)
            ' Throws on an empty cleaned path, so the mapping's own root entry can never be
            ' deleted through this method.
            Requires.NotNullOrEmpty("folder", CleanFolderPath(folder.FolderPath))
            Dim entry = GetEntry(folder)
            Requires.NotNull("folder", entry)

            If entry.CanEdit(User.UserID) Then
                entry.Delete()
            Else
                Throw New Exception("User not allowed to delete folder")
            End If

        End Sub

        Public Overrides Function FolderExists(folderPath As String, folderMapping As FolderMappingInfo) As Boolean
            Requires.NotNull("folderPath", folderPath)

            LoadAndCheckSettings(folderMapping)

            folderPath = CleanFolderPath(folderPath)
            ' An empty path exists only when a root is configured (EntryId above 0); a negative
            ' EntryId means no root, so every path reports False. EntryId 0 with an empty path
            ' falls through to the path lookup.
            If folderPath = "" AndAlso Settings.EntryId > 0 Then
                Return True
            ElseIf Settings.EntryId < 0 Then
                Return False
            Else
                Return API.GetFolderByPath(folderMapping.PortalID, Settings.EntryId, folderPath, ThreadLocale, False) IsNot Nothing
            End If

        End Function

        Public Overrides Function GetSubFolders(folderPath As String, folderMapping As FolderMappingInfo) As IEnumerable(Of String)
            Requires.NotNull("folderPath", folderPath)

            LoadAndCheckSettings(folderMapping)

            ' The empty path lists just the mapping root, e.g. mapping "Docs" gives {"Docs/"}.
            If folderPath = "" Then
                Return {Mapping.MappingName & "/"}
            Else
                Dim folder = GetEntry(folderPath)
                Requires.NotNull("folder", folder)
                ' Cleaning first and then prefixing makes "a" and "Docs/a" both become "Docs/a/",
                ' so every returned child looks like "Docs/a/<title>/".
                folderPath = Mapping.MappingName & "/" & CleanFolderPath(folderPath)

                If Not folderPath.EndsWith("/") Then folderPath = folderPath & "/"
                Dim list As New List(Of String)
                For Each entry In API.GetFolderContents(folderMapping.PortalID, folder.EntryId, -1, False, ThreadLocale, False, False, False, False, "", 0, -1, -1)

                    ' Only collections are folders; files in the folder are skipped.
                    If entry.IsCollection Then
                        list.Add(folderPath & entry.Title & "/")
                    End If
                Next
                Return list
            End If
        End Function


        Public Overrides Sub RenameFolder(folder As IFolderInfo, newFolderName As String)
            Requires.NotNull("folder", folder)

            LoadAndCheckSettings(folder)

            Dim entry = GetEntry(folder)
            Requires.NotNull("folder", entry)

            If entry.CanEdit(User.UserID) Then
                ' In a language other than the portal default only the localized title is written,
                ' leaving the base Title untouched; in the default language the base Title is
                ' overwritten.
                If ThreadLocale <> PortalLocale Then
                    entry.TitleLocalizations(ThreadLocale) = newFolderName
                    'Note that we're updating title META only, not Body. For binary META (files) there is no body or Body is an abstract. 
                    'should we have Abstract be part of META? Although Abstract for binaries is fully indexed (if Index option is selecting in Mirrored Folder settings)
                    EntriesController.UpdateEntry(entry, True, False, False, False)
                Else
                    entry.Title = newFolderName
                    EntriesController.UpdateEntry(entry, False, False, False, False)
                End If
            Else
                Throw New Exception("User not allowed to edit folder's name")
            End If

        End Sub

        ''' <summary>
        ''' Attributes are unsupported: GetFileAttributes returns Nothing and SetFileAttributes
        ''' ignores its input.
        ''' </summary>
        Public Overrides Function SupportsFileAttributes() As Boolean
            Return False
        End Function

        Public Overrides Function GetFileAttributes(file As IFileInfo) As Nullable(Of IO.FileAttributes)
            Return Nothing
        End Function

        Public Overrides Sub SetFileAttributes(file As IFileInfo, fileAttributes As IO.FileAttributes)
            ' NOP
        End Sub

#Region " Custom Code "

        Private Sub LoadAndCheckSettings(file As IFileInfo)
            ' Both item overloads resolve the mapping by FolderMappingID through DNN's
            ' FolderMappingController and defer to the FolderMappingInfo overload.
            LoadAndCheckSettings(ComponentBase(Of IFolderMappingController, FolderMappingController).Instance.GetFolderMapping(file.FolderMappingID))
        End Sub

        Private Sub LoadAndCheckSettings(folder As IFolderInfo)
            LoadAndCheckSettings(ComponentBase(Of IFolderMappingController, FolderMappingController).Instance.GetFolderMapping(folder.FolderMappingID))
        End Sub

        Private Sub LoadAndCheckSettings(folderMapping As FolderMappingInfo)
            ' Settings are rebuilt only when the mapping id changes; repeated calls for the same
            ' mapping reuse the cached settings, even if the stored mapping settings changed
            ' meanwhile.
            If Mapping Is Nothing OrElse Mapping.FolderMappingID <> folderMapping.FolderMappingID Then
                Mapping = folderMapping
                PortalId = folderMapping.PortalID
                Settings = New DMXFolderSettings(folderMapping)
                ' The root entry is fetched with an empty locale, unlike the lookups elsewhere
                ' that pass ThreadLocale.
                RootEntry = EntriesController.GetEntry(PortalId, Settings.EntryId, "", False, False)
            End If
        End Sub

        Private Function GetEntry(file As IFileInfo) As EntryInfo
            ' The file path is the cleaned folder path, a slash and the file name: a folder
            ' cleaned to "a" and file "x.pdf" give "a/x.pdf"; the mapping root cleans to "" and
            ' gives "/x.pdf".
            Return API.GetFileByPath(file.PortalId, Settings.EntryId, CleanFolderPath(file.Folder) & "/" & file.FileName, ThreadLocale, True)
        End Function

        Private Function GetEntry(folder As IFolderInfo) As EntryInfo
            Dim entry As EntryInfo

            Dim path = CleanFolderPath(folder.FolderPath)
            ' The mapping root is loaded directly by the configured entry id instead of through a
            ' path lookup.
            If path = "" Then
                entry = EntriesController.GetEntry(folder.PortalID, Settings.EntryId, ThreadLocale, True, False)
            Else
                entry = API.GetFolderByPath(folder.PortalID, Settings.EntryId, path, ThreadLocale, False)
            End If

            Return entry
        End Function

        Private Function GetEntry(folderPath As String) As EntryInfo

            folderPath = CleanFolderPath(folderPath)

            ' Uses the cached PortalId, so it depends on LoadAndCheckSettings having run for the
            ' right mapping.
            Return API.GetFolderByPath(PortalId, Settings.EntryId, folderPath, ThreadLocale, False)
        End Function

        ''' <summary>
        ''' Returns the root id for the mapping root; for any other path it reads EntryId from the
        ''' path lookup, which must find a folder.
        ''' </summary>
        Private Function GetEntryId(folder As IFolderInfo) As Integer
            Dim entryId = Settings.EntryId

            Dim path = CleanFolderPath(folder.FolderPath)
            If path <> "" Then
                entryId = API.GetFolderByPath(PortalId, Settings.EntryId, path, ThreadLocale, False).EntryId
            End If

            Return entryId
        End Function


        ''' <summary>
        ''' Removes the mapping name prefix after normalizing: with mapping "Docs", "Docs" becomes
        ''' "", "Docs/a/b" becomes "a/b", and "Other/a" is returned unchanged.
        ''' </summary>
        Private Function CleanFolderPath(folderPath As String) As String
            folderPath = folderPath.PathNormalize
            If folderPath = Mapping.MappingName Then
                Return ""
            Else
                If folderPath.StartsWith($"{Mapping.MappingName}/") Then
                    folderPath = folderPath.Substring(Mapping.MappingName.Length + 1)
                End If
                Return folderPath
            End If
        End Function

#End Region


    End Class


    ''' <summary>
    ''' Holds the mapping's configured root entry id; -1 is its initial value, which FolderExists
    ''' treats as no root configured.
    ''' </summary>
    Public Class DMXFolderSettings

        Public Property EntryId As Integer = -1

        ''' <summary>
        ''' Loads configuration settings
        ''' </summary>
        ''' <param name="folderMappingSettings">Folder mapping settings</param>
        Public Sub New(folderMappingSettings As Hashtable)
            ' This constructor keeps no FolderMappingInfo, so Save relies on one of the other two
            ' constructors having set _folderMapping.
            Load(folderMappingSettings)
        End Sub

        Public Sub New(folderMappingId As Integer)
            _folderMapping = ComponentBase(Of IFolderMappingController, FolderMappingController).Instance.GetFolderMapping(folderMappingId)
            Load(_folderMapping.FolderMappingSettings)
        End Sub


        Public Sub New(folderMapping As FolderMappingInfo)
            _folderMapping = folderMapping
            Load(folderMapping.FolderMappingSettings)
        End Sub

        Private _folderMapping As FolderMappingInfo
        ''' <summary>
        ''' Save settings in the specified folderMappingId instance
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Save()
            ' Writes the id back into the mapping's settings hashtable, then persists the whole
            ' mapping through DNN's controller.
            _folderMapping.FolderMappingSettings("EntryId") = EntryId
            ComponentBase(Of IFolderMappingController, FolderMappingController).Instance.UpdateFolderMapping(_folderMapping)
        End Sub

        Private Sub Load(settings As Hashtable)
            ' Reads the "EntryId" key into EntryId; Save writes the same key back.
            settings.ReadValue("EntryId", EntryId)
        End Sub

    End Class
End Namespace
