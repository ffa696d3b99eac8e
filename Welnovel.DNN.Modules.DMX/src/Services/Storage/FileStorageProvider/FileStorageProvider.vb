' Stores module files on disk under a per-portal base folder and returns a relative key; reads,
' deletes and cleanup later resolve that key against the same folder. Each StoreFile overload
' builds a date subfolder from the portal's ProviderSettings and asks GetNewFileName for an unused
' name. It then writes the data and returns the subfolder plus the name. It returns an empty
' string instead when the written file is missing or, where a source length is known, that length
' differs. FileBasePath resolves and caches the base folder per portal, and the cache is shared
' through DNN. ScheduledCleanup walks the tree and removes file_* files for which GetEntryByEntry
' returns no row.
Imports System.IO
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Framework.Providers

Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Data
Imports DotNetNuke.Security.Permissions
Imports System.Web

Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Common.Globals

Namespace Services.Storage.FileStorageProvider
Public Class FileStorageProvider
    Inherits StorageProvider

    ''' <summary>
    ''' Extension given to stored files when ChangeFileExtensions is on; FileStorageScripts also
    ''' uses it to rename existing files.
    ''' </summary>
    Public Const glbExtension As String = ".resources"

#Region " Private Members "

    Private Const ProviderType As String = "dmxstorage"

    Private _providerConfiguration As ProviderConfiguration = ProviderConfiguration.GetProviderConfiguration(ProviderType)


    Private Const _fileBasePathPattern As String = "[HOMEDIRECTORY]/DMX/"

    ''' <summary>
    ''' Maps a portal id to its resolved base folder. The table is loaded from and written back to
    ''' the DNN cache entry "FileBasePaths", so every provider instance sees paths already resolved.
    ''' </summary>
    Private _fileBasePaths As Hashtable

    ''' <summary>
    ''' Once a folder holds more than this many files, new files go to numbered subfolders (1/, 2/,
    ''' ...).
    ''' </summary>
    Private Const MaxFilesPerDir As Integer = 1000

#End Region

#Region " Public Properties "

    Private _providerId As Integer = -1
    Public Overrides Property ProviderID() As Integer
        Get
            Return _providerId
        End Get
        Set(ByVal value As Integer)
            _providerId = value
        End Set
    End Property

    Public Overrides ReadOnly Property ProviderName() As String
        Get
            Return "FileStorageProvider"
        End Get
    End Property

    Public ReadOnly Property FileBasePathPattern() As String
        Get
            Return _fileBasePathPattern
        End Get
    End Property

    ''' <summary>
    ''' Works out and caches the base folder for a portal. The result always ends in a slash
    ''' because callers append keys by plain concatenation.
    ''' </summary>
    Default Public ReadOnly Property FileBasePath(ByVal PortalId As Integer) As String
        Get
            ' A failed cache read is ignored, and the table is then started empty on the next
            ' line.
            If _fileBasePaths Is Nothing Then
                Try
                    _fileBasePaths = DataCache.GetCache("FileBasePaths")
                Catch ex As Exception
                End Try
            End If
            If _fileBasePaths Is Nothing Then _fileBasePaths = New Hashtable
            If _fileBasePaths(PortalId) Is Nothing Then
                Dim strPortalPath As String = String.Empty

                Dim settings As Welnovel.DNN.Modules.DMX.Services.Storage.FileStorageProvider.ProviderSettings = ProviderSettings.GetProviderSettings(PortalId)
                ' Example: an empty FileDirectory and a home directory of "Portals/0" give
                ' "Portals/0/DMX/". That path is relative, so it is joined to the application's
                ' physical path below.
                If settings.FileDirectory <> "" Then
                    strPortalPath = settings.FileDirectory
                Else
                    strPortalPath = _fileBasePathPattern
                End If
                If strPortalPath.Contains("[HOMEDIRECTORY]") Then
                    Dim objPorts As New PortalController
                    Dim objPort As PortalInfo = objPorts.GetPortal(PortalId)
                    strPortalPath = strPortalPath.Replace("[HOMEDIRECTORY]", objPort.HomeDirectory)
                End If

                ' [PORTALID] lets one FileDirectory value give each portal its own folder, e.g.
                ' "D:/Files/[PORTALID]/" becomes "D:/Files/3/" for portal 3.
                strPortalPath = strPortalPath.Replace("[PORTALID]", PortalId.ToString)

                ' Slashes are made uniform because subfolders and keys are later appended with
                ' "/".
                strPortalPath = strPortalPath.Replace("\", "/")

                If Not Path.IsPathRooted(strPortalPath) Then
                    strPortalPath = Path.Combine(DotNetNuke.Common.Globals.ApplicationMapPath, strPortalPath)
                End If

                If Not strPortalPath.EndsWith("/") Then strPortalPath = strPortalPath & "/"

                ' The lock guards only the write, since the table may also be reached by other
                ' requests through the cache.
                SyncLock _fileBasePaths.SyncRoot
                    _fileBasePaths(PortalId) = strPortalPath
                End SyncLock

                DataCache.SetCache("FileBasePaths", _fileBasePaths)
            End If
            Return _fileBasePaths(PortalId)
        End Get
    End Property

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Returns a name relative to Directory: an optional "n/" overflow-subfolder prefix, then
    ''' "file_", the timestamp, RandomString(3, 6), "_", a counter and the extension, e.g.
    ''' "2/file_&lt;date&gt;_&lt;time&gt;_&lt;random&gt;_0.resources". Any folder it picks is
    ''' created.
    ''' </summary>
    Private Function GetNewFileName(ByVal Directory As String, ByVal OriginalExtension As String, ByVal ChangeFileExtension As Boolean) As String
        ' Directory must end with "/" because subfolder numbers and names are appended by plain
        ' concatenation.
        Dim subdir As Integer = 0
        If Not IO.Directory.Exists(Directory) Then
            IO.Directory.CreateDirectory(Directory)
        End If
        ' Overflow starts only once this folder holds more than MaxFilesPerDir files. Subfolders
        ' 1, 2, ... are then probed, each created if missing, until one holds fewer than
        ' MaxFilesPerDir. Example: 1001 files here, 1000 in 1/ and 10 in 2/ give subdir 2.
        If IO.Directory.GetFiles(Directory).Length > MaxFilesPerDir Then
            Do
                subdir += 1
                Dim PotNewDir = Directory & subdir.ToString & "/"
                If Not IO.Directory.Exists(PotNewDir) Then
                    IO.Directory.CreateDirectory(PotNewDir)
                End If
            Loop While IO.Directory.GetFiles(Directory & subdir.ToString & "/").Length >= MaxFilesPerDir
        End If
        Dim strFileName As String = "file_" & Format(Now, "yyyyMMdd_HHmmss_") & RandomString(3, 6) & "_"
        If subdir > 0 Then
            strFileName = subdir & "/" & strFileName
        End If
        Dim i As Integer = 0

        Dim extension As String = glbExtension
        If Not ChangeFileExtension Then
            extension = OriginalExtension
        End If

        ' A folder that was just created is empty, so the counter stays 0. Otherwise the counter
        ' rises until no file of that name exists, e.g. _0 and _1 taken gives _2.
        If Not IO.Directory.Exists(Path.GetDirectoryName(Directory & strFileName)) Then
            IO.Directory.CreateDirectory(Path.GetDirectoryName(Directory & strFileName))
        Else
            Do While File.Exists(Directory & strFileName & i.ToString & extension)
                i = i + 1
            Loop
        End If
        Return strFileName & i.ToString & extension

    End Function

    ''' <summary>
    ''' Handles one folder and then recurses. Files named like GetNewFileName output whose key
    ''' matches no entry are moved to the graveyard or deleted, and Verify.txt is removed.
    ''' Subfolders are handled next, and then the folder itself is deleted if empty, which includes
    ''' the base folder when nothing is left in it.
    ''' </summary>
    Private Sub CheckFolder(ByVal PortalId As Integer, ByVal BasePath As String, ByVal Path As String)

        Dim lstMissing As New List(Of String)

        For Each strFile In IO.Directory.GetFiles(Path, "file_*.*")
            ' The key is the full path minus the BasePath prefix, so BasePath must be the same
            ' prefix StoreFile used when the key was made.
            Using dr As IDataReader = DataProvider.Instance.GetEntryByEntry(PortalId, Mid(strFile, BasePath.Length + 1))
                If Not dr.Read Then lstMissing.Add(strFile)
            End Using
        Next
        ' Orphans are first collected during the scan and only moved or deleted after it finishes.
        If Common.Settings.PortalSettings.GetPortalSettings(PortalId).UseGraveYard Then
            For Each strFile As String In lstMissing
                Dim newFile As String = ""
                ' The graveyard copy gets a fresh random "orphan-" name with the provider
                ' extension, and the old key is not kept.
                newFile = StorageController.GetGraveyardPath(PortalId) & "orphan-" & RandomString(5, 10) & glbExtension
                IO.File.Move(strFile, newFile)
            Next

        Else
            For Each strFile As String In lstMissing
                IO.File.Delete(strFile)
            Next

        End If
        If IO.File.Exists(IO.Path.Combine(Path, "Verify.txt")) Then IO.File.Delete(IO.Path.Combine(Path, "Verify.txt"))

        ' Subfolders are handled before the emptiness check, so a folder emptied by its children's
        ' cleanup is removed in the same pass.
        For Each strSub In IO.Directory.GetDirectories(Path)
            CheckFolder(PortalId, BasePath, strSub)
        Next

        If IO.Directory.GetFiles(Path, "*.*").Length = 0 And IO.Directory.GetDirectories(Path).Length = 0 Then
            IO.Directory.Delete(Path)
        End If
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' fileKey is the relative key from StoreFile (keys written with "\" read as well). FileShare.Read lets
    ''' several readers open the same file at once, and the caller must close the stream.
    ''' </summary>
    Public Overrides Function RetrieveFile(ByVal portalId As Integer, ByVal fileKey As String) As System.IO.Stream
        Return New FileStream(Path.Combine(FileBasePath(portalId), fileKey.Replace("\", "/")), FileMode.Open, FileAccess.Read, FileShare.Read)
    End Function

    Public Overrides Function CopyFile(ByVal portalId As Integer, ByVal fileKey As String) As String
        Return "Not Implemented"
    End Function

    ''' <summary>
    ''' Stream overload. A seekable stream is rewound so the whole content is copied. A non-seekable
    ''' stream leaves sourceLength at -1, and then only the file's existence is checked.
    ''' </summary>
    Protected Overrides Function StoreFile(ByVal portalId As Integer, ByVal file As System.IO.Stream, ByVal originalFilename As String) As String
        Dim sourceLength As Long = -1
        If file.CanSeek Then
            If file.Position <> 0 Then
                file.Seek(0, SeekOrigin.Begin)
            End If
            sourceLength = file.Length
        End If
        Dim settings As Welnovel.DNN.Modules.DMX.Services.Storage.FileStorageProvider.ProviderSettings = ProviderSettings.GetProviderSettings(portalId)
        ' In .NET date formats a backslash escapes the next character, so backslashes become "_"
        ' for formatting and each "_" then becomes "/". The default "yyyy\MM\" gives the
        ' four-digit year, "/", the two-digit month, "/". A literal "_" in the setting also turns
        ' into a folder separator.
        Dim strSubDir As String = IIf(settings.SubDirString = "", "", Now.ToString(settings.SubDirString.Replace("\", "_")).Replace("_", "/"))
        ' A trailing "/" is needed because GetNewFileName appends names directly.
        If strSubDir <> "" And Not strSubDir.EndsWith("/") Then strSubDir = strSubDir & "/"
        Dim strPath As String = FileBasePath(portalId) & strSubDir.Replace("\", "/")

        Dim fileName As String = GetNewFileName(strPath, Path.GetExtension(originalFilename), settings.ChangeFileExtensions)

        Using s As FileStream = IO.File.Create(strPath & fileName)
            If file.CanSeek Then
                file.Seek(0, SeekOrigin.Begin)
            End If
            ' Copies in chunks until Read returns 0; that last pass writes zero bytes.
            Dim bufferSize As Integer = 25000
            Dim buffer(bufferSize) As Byte
            Dim count As Integer
            Do
                count = file.Read(buffer, 0, bufferSize)
                s.Write(buffer, 0, count)
            Loop While count <> 0
        End Using
        ' A failure to set attributes is only logged and does not fail the store.
        Try
            IO.File.SetAttributes(strPath & fileName, FileAttributes.Normal)
        Catch
            LoggingController.LogMessage(SimpleLogger.Level.Info, "Could not set attributes")
        End Try
        ' The empty string tells the caller the store failed. Otherwise the key is the date
        ' subfolder plus the name, e.g. "<year>/<month>/2/file_..._0.resources". And does not
        ' short-circuit here, but the file is known to exist once OrElse reaches it.
        If Not IO.File.Exists(strPath & fileName) OrElse (sourceLength > 0 And New FileInfo(strPath & fileName).Length <> sourceLength) Then
            Return ""
        Else
            Return strSubDir & fileName
        End If

    End Function

    ''' <summary>
    ''' Path overload. The source length is read first, so filePath must exist. With moveFile the
    ''' source is deleted after the copy, and a failed delete is only logged.
    ''' </summary>
    Protected Overrides Function StoreFile(ByVal portalId As Integer, ByVal filePath As String, ByVal originalFilename As String, ByVal moveFile As Boolean) As String

        Dim sourceLength As Long = (New FileInfo(filePath)).Length

        Dim settings As ProviderSettings = ProviderSettings.GetProviderSettings(portalId)
        Dim strSubDir As String = IIf(settings.SubDirString = "", "", Now.ToString(settings.SubDirString.Replace("\", "_")).Replace("_", "/"))
        If strSubDir <> "" And Not strSubDir.EndsWith("/") Then strSubDir = strSubDir & "/"
        Dim strPath As String = FileBasePath(portalId) & strSubDir.Replace("\", "/")

        Dim fileName As String = GetNewFileName(strPath, Path.GetExtension(originalFilename), settings.ChangeFileExtensions)

        LoggingController.LogMessage(SimpleLogger.Level.Info, "Moving file from {0} to {1}", filePath, strPath & fileName)
        CopyBigFile(filePath, strPath & fileName)
        Try
            File.SetAttributes(strPath & fileName, FileAttributes.Normal)
        Catch
            LoggingController.LogMessage(SimpleLogger.Level.Info, "Could not set attributes")
        End Try

        If moveFile Then
            Try
                IO.File.Delete(filePath)
            Catch ex As Exception
                LoggingController.LogMessage(SimpleLogger.Level.Info, "Could not delete previous file")
            End Try
        End If

        ' Success requires the target to exist with exactly the source length.
        If Not IO.File.Exists(strPath & fileName) OrElse Not New FileInfo(strPath & fileName).Length = sourceLength Then
            Return ""
        Else
            LoggingController.LogMessage(SimpleLogger.Level.Info, "Done with {0}", strSubDir & fileName)
            Return strSubDir & fileName
        End If

    End Function


    ''' <summary>
    ''' Posted-file overload; only the existence of the saved file is checked, not its length.
    ''' </summary>
    Protected Overrides Function StoreFile(ByVal portalId As Integer, ByRef postedFile As System.Web.HttpPostedFile) As String

        Dim settings As ProviderSettings = ProviderSettings.GetProviderSettings(portalId)
        Dim strSubDir As String = IIf(settings.SubDirString = "", "", Now.ToString(settings.SubDirString.Replace("\", "_")).Replace("_", "/"))
        If strSubDir <> "" And Not strSubDir.EndsWith("/") Then strSubDir = strSubDir & "/"
        Dim strPath As String = FileBasePath(portalId) & strSubDir.Replace("\", "/")

        Dim fileName As String = GetNewFileName(strPath, Path.GetExtension(postedFile.FileName), settings.ChangeFileExtensions)

        postedFile.SaveAs(strPath & fileName)
        Try
            File.SetAttributes(strPath & fileName, FileAttributes.Normal)
        Catch
            LoggingController.LogMessage(SimpleLogger.Level.Info, "Could not set attributes")
        End Try
        If Not IO.File.Exists(strPath & fileName) Then
            Return ""
        Else
            Return strSubDir & fileName
        End If

    End Function

    ''' <summary>
    ''' Tests write access by creating and then removing test.txt in location, so location must end
    ''' in a path separator. It returns "Success" or Nothing, and a failed delete also counts as
    ''' failure.
    ''' </summary>
    Public Overrides Function VerifyFileLocation(ByVal portalId As Integer, ByVal location As String) As String
        Dim sw As StreamWriter = Nothing
        Dim success As Boolean = True
        Try
            sw = New StreamWriter(location & "test.txt")
            sw.WriteLine("Testing")
            sw.Flush()
        Catch ex As Exception
            success = False
        Finally
            If sw IsNot Nothing Then sw.Close()
            Try
                File.Delete(location & "test.txt")
            Catch ex As Exception
                success = False
            End Try
        End Try
        If success Then
            Return "Success"
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Any exception from resolving the path or deleting is swallowed, so this never throws to the
    ''' caller.
    ''' </summary>
    Protected Overrides Sub DeleteFile(ByVal portalId As Integer, ByVal fileKey As String)
        Try
            File.Delete(Path.Combine(FileBasePath(portalId), fileKey.Replace("\", "/")))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The base folder is both the scan root and the prefix that CheckFolder strips to form keys.
    ''' </summary>
    Public Overrides Sub ScheduledCleanup(ByVal portalId As Integer)
        Dim basePath As String = FileBasePath(portalId)
        CheckFolder(portalId, basePath, basePath)
    End Sub

    Public Overrides ReadOnly Property SupportSeeks As Boolean
        Get
            ' True because RetrieveFile hands back a FileStream opened on the file itself.
            Return True
        End Get
    End Property

    Public Overrides Function SupportsDirectLinks(ByVal portalId As Integer) As Boolean
        Return False
    End Function

    Public Overrides Function RetrieveDirectLink(ByVal portalId As Integer, ByVal fileKey As String, ByVal fileName As String, ByVal mimeType As String) As String
        Return ""
    End Function

#End Region

End Class
End Namespace
