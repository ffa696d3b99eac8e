' Builds zip archives from stored entries or disk files, and unpacks zip archives to disk or into
' the entry store. The ZipUp overloads resolve a user and pass each requested entry to
' AddEntryToZip, which writes file entries and recurses into collections; each added entry is
' logged as a download. AddFilesToZip and ZipUpDirectory build archives from disk files,
' rebuilding an existing archive through a ".tmp" copy. UnzipFile extracts into a folder,
' rejecting entries that resolve outside it and optionally checking extensions against a host
' setting. UnzipPostedFile saves an upload and unzips it, while UnzipZipFile imports a stored zip
' entry's contents as entries, creating collections for its folders.
Imports System.IO
Imports System.IO.Compression
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports DotNetNuke.Entities.Users

Namespace Services

Public Class Compression

#Region " Zip "
    ''' <summary>
    ''' entryList is either "searchresults" (any case) or entry ids separated by commas or
    ''' semicolons, optionally prefixed with "ent". Returns the path of the new archive in the
    ''' temporary files folder. An entry that throws is skipped and the loop goes on.
    ''' </summary>
    Public Shared Function ZipUp(ByVal portalId As Integer, ByVal entryList As String, ByVal includeChildren As Boolean) As String

        ' The name joins a yyyyMMdd stamp with a random string, so archives made on the same day
        ' still get distinct names.
        Dim outstr = "_temp_" & Format(Now, "yyyyMMdd") & Globals.RandomString(10, 15) & ".resources"

        outstr = Paths.GetMappedPath(Paths.PathTypes.TemporaryFiles) & outstr

        ' Disposing the archive writes the zip directory and closes the file stream, so the file
        ' is complete only after End Using, before the path is returned.
        Using s As ZipArchive = New ZipArchive(System.IO.File.Create(outstr), ZipArchiveMode.Create)

            Dim u = DMXUser.GetCurrentUser

            ' Search results are always added with includeChildren False, so a collection in the
            ' results adds nothing to the archive.
            If entryList.ToLower = "searchresults" Then
                For Each eId In Search.SearchController.GetSearchResultsEntryIdList(portalId, u, DefaultPermissionTypes.VIEW, Search.SearchController.SearchId, "", -1, "EntryId")
                    Try
                        AddEntryToZip(u, s, portalId, eId, "", False)
                        ' Logging runs only when AddEntryToZip returned without throwing; a
                        ' failing entry gets neither content nor a log record.
                        Services.Logging.LoggingController.Log(portalId, eId, u.UserID, "Download")
                    Catch ex As Exception

                    End Try
                Next
            Else
                ' For example "ent12,ent15;20" becomes "12;15;20" and splits into "12", "15" and
                ' "20". Empty pieces from trailing separators fail IsNumeric and are skipped.
                entryList = entryList.Replace("ent", "").Replace(",", ";")
                Dim entries() As String = entryList.Split(";")

                For Each e As String In entries
                    If IsNumeric(e) Then
                        Try
                            AddEntryToZip(u, s, portalId, e, "", includeChildren)
                            Services.Logging.LoggingController.Log(portalId, CInt(e), u.UserID, "Download")
                        Catch ex As Exception

                        End Try
                    End If
                Next e
            End If
        End Using
        Return outstr
    End Function

    ''' <summary>
    ''' A userId of -1 means the current user without the per-entry VIEW check in the Sub overload.
    ''' </summary>
    Public Shared Function ZipUp(ByVal portalId As Integer, ByVal entryList As List(Of Integer), ByVal includeChildren As Boolean) As String
        Return ZipUp(portalId, -1, entryList, includeChildren)
    End Function

    ''' <summary>
    ''' The file stream created here is handed to the Sub overload, whose ZipArchive closes it on
    ''' disposal, so the returned path points to a finished archive.
    ''' </summary>
    Public Shared Function ZipUp(ByVal portalId As Integer, ByVal userId As Integer, ByVal entryList As List(Of Integer), ByVal includeChildren As Boolean) As String
        Dim outstr = Globals.GetTempFilepath(portalId)
        ZipUp(portalId, userId, entryList, includeChildren, File.Create(outstr))
        Return outstr
    End Function

    ''' <summary>
    ''' userId -2 uses the current user and skips permission checks; -1 uses the current user and
    ''' skips HasEntryPermission; any other value loads that user and requires VIEW per entry.
    ''' Unlike the string overload, an exception here ends the loop.
    ''' </summary>
    Public Shared Sub ZipUp(ByVal portalId As Integer, ByVal userId As Integer, ByVal entryList As List(Of Integer), ByVal includeChildren As Boolean, ByRef zipStream As Stream)
        Using s As ZipArchive = New ZipArchive(zipStream, ZipArchiveMode.Create)

            Dim u As DMXUser = Nothing
            Dim permCheck As Boolean = True

            If userId = -2 Then
                permCheck = False
                u = DMXUser.GetCurrentUser
            ElseIf userId = -1 Then
                u = DMXUser.GetCurrentUser
            Else
                u = New DMXUser(New UserController().GetUser(portalId, userId))
            End If
            If permCheck Then
                For Each eid As Integer In entryList
                    ' OrElse short-circuits, so for -1 HasEntryPermission is never called.
                    If userId = -1 OrElse Permissions.EntryPermissionController.HasEntryPermission(portalId, eid, DefaultPermissionTypes.VIEW, userId) Then

                        AddEntryToZip(u, s, portalId, eid, "", includeChildren)
                        Services.Logging.LoggingController.Log(portalId, eid, u.UserID, "Download")
                    End If
                Next
            Else
                For Each eid As Integer In entryList
                    AddEntryToZip(u, s, portalId, eid, "", includeChildren)
                    Services.Logging.LoggingController.Log(portalId, eid, u.UserID, "Download")
                Next
            End If

        End Using
    End Sub

    ''' <summary>
    ''' Content is added only when EntryToSend reports an ErrorCode of -1 or lower. Entries whose
    ''' type starts with neither "File" nor "Collection" add nothing. folderPath grows by each
    ''' collection title, so collection "A" holding collection "B" holding "f.txt" yields the zip
    ''' name "A/B/f.txt".
    ''' </summary>
    Private Shared Sub AddEntryToZip(ByRef user As DMXUser, ByRef zipFile As ZipArchive, ByVal portalId As Integer, ByVal entryId As Integer, ByVal folderPath As String, ByVal includeChildren As Boolean)
        Dim e As New EntryToSend(portalId, entryId, user, "", False, "")

        If e.ErrorCode <= -1 Then
            If e.Entry.EntryType.StartsWith("File") Then
                Using s As Stream = StorageProvider.Instance(e.Entry.PortalId).RetrieveFile(e.Entry)
                    ' Returning here still disposes the stream, and no zip entry is created for
                    ' this file.
                    If s Is Nothing Then Return

                    Dim file As ZipArchiveEntry = zipFile.CreateEntry(folderPath & e.Entry.OriginalFileName)
                    ' The zip timestamp is the entry's creation time, not the time of zipping.
                    file.LastWriteTime = e.Entry.Created
                    Using w = file.Open()

                        Try
                            ' If the copy throws, the zip entry keeps whatever bytes were written
                            ' and zipping continues with the next entry.
                            Common.Globals.CopyBigStream(s, w)

                        Catch ex As Exception

                        End Try
                    End Using

                End Using

            ElseIf e.Entry.EntryType.StartsWith("Collection") Then

                If includeChildren Then
                    ' user is ByRef, so the user loaded here is also seen by the caller and by
                    ' each recursive call.
                    If user Is Nothing Then user = DMXUser.GetCurrentUser
                    ' Children are listed for this user's id and the current thread's culture
                    ' name, and each is added with the same includeChildren, so the whole subtree
                    ' is walked.
                    For Each c In EntriesController.GetCollectionContents(e.Entry.PortalId, e.Entry.EntryId, user.UserID, False, Threading.Thread.CurrentThread.CurrentCulture.Name, False, False, False, False)
                        AddEntryToZip(user, zipFile, portalId, c.EntryId, folderPath & e.Entry.Title & "/", includeChildren)
                    Next
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Passing directory as basePath makes every zip name relative to that directory.
    ''' </summary>
    Public Shared Sub ZipUpDirectory(zipFilePath As String, directory As String)
        ZipUpDirectory(zipFilePath, directory, directory)
    End Sub

    Public Shared Sub ZipUpDirectory(zipFilePath As String, directory As String, basePath As String)

        If System.IO.Directory.Exists(directory) Then
            If basePath = "" Then basePath = directory
            Dim files As New List(Of String)
            ' The list is filled with every file under directory, including subfolders.
            Globals.GetFileListRecursive(directory, files)
            AddFilesToZip(zipFilePath, files, basePath, False)
        End If
    End Sub

    ''' <summary>
    ''' With an empty basePath, Mid keeps the whole path, so zip names are the full file paths with
    ''' leading slashes trimmed.
    ''' </summary>
    Public Shared Sub AddFilesToZip(zipFilePath As String, files As List(Of String), deleteOriginal As Boolean)
        AddFilesToZip(zipFilePath, files, "", deleteOriginal)
    End Sub

    ''' <summary>
    ''' An existing archive is rebuilt: its old entries are copied except those whose FullName
    ''' equals one of the strings in files exactly, then the new files are appended. An empty files
    ''' list leaves any existing archive untouched.
    ''' </summary>
    Public Shared Sub AddFilesToZip(zipFilePath As String, files As List(Of String), basePath As String, deleteOriginal As Boolean)

        If files.Count <> 0 Then
            ' A stale ".tmp" would make File.Move fail, because File.Move throws when the
            ' destination exists.
            If File.Exists(zipFilePath & ".tmp") Then File.Delete(zipFilePath & ".tmp")

            If File.Exists(zipFilePath) Then
                File.Move(zipFilePath, zipFilePath & ".tmp")
                Using z = New ZipArchive(File.Create(zipFilePath), ZipArchiveMode.Create)
                    Using oldZip = New ZipArchive(File.OpenRead(zipFilePath & ".tmp"), ZipArchiveMode.Read)
                        For Each ze In oldZip.Entries
                            If Not files.Contains(ze.FullName) Then
                                Dim zeOut As ZipArchiveEntry = z.CreateEntry(ze.FullName)
                                Using zeStream As Stream = zeOut.Open
                                    Common.Globals.CopyBigStream(ze.Open, zeStream)
                                End Using
                            End If
                        Next
                    End Using
                    ' The inner Using has already closed the old archive, so its ".tmp" copy can
                    ' be deleted here.
                    File.Delete(zipFilePath & ".tmp")

                    For Each f In files
                        Try
                            ' The source is read from f and stored under its name relative to
                            ' basePath. Failures per file are swallowed.
                            ZipFileExtensions.CreateEntryFromFile(z, f, Mid(f, basePath.Length + 1).TrimStart("\"c, "/"c))
                            ' The original file is deleted only after its zip entry was created;
                            ' if creation throws, the file stays.
                            If deleteOriginal Then File.Delete(f)

                        Catch ex As Exception

                        End Try
                    Next f
                End Using
            Else
                Using z = New ZipArchive(File.Create(zipFilePath), ZipArchiveMode.Create)
                    For Each f In files
                        Try
                            ' For example, basePath "C:\data" and f "C:\data\sub\x.txt" give Mid
                            ' from position 8, "\sub\x.txt", trimmed to "sub\x.txt".
                            ZipFileExtensions.CreateEntryFromFile(z, f, Mid(f, basePath.Length + 1).TrimStart("\"c, "/"c))
                            If deleteOriginal Then File.Delete(f)
                        Catch ex As Exception

                        End Try
                    Next f
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' The defaults delete the archive after unpacking and do not check extensions.
    ''' </summary>
    Public Shared Sub UnzipFile(zipFilePath As String, targetDir As String)
        UnzipFile(zipFilePath, targetDir, True, False)
    End Sub

    Public Shared Sub UnzipFile(zipFilePath As String, targetDir As String, deleteAfterUnpack As Boolean)
        UnzipFile(zipFilePath, targetDir, deleteAfterUnpack, False)
    End Sub

    Public Shared Sub UnzipFile(zipFilePath As String, targetDir As String, deleteAfterUnpack As Boolean, checkExtensions As Boolean)
        ' The trailing separator makes the StartsWith check compare against a whole folder, so
        ' "C:\out2\x" is not taken as inside "C:\out\".
        If Not targetDir.EndsWith(Path.DirectorySeparatorChar) Then targetDir = targetDir & Path.DirectorySeparatorChar
        Dim targetName As String
        Dim baseDir As String = System.IO.Path.GetFullPath(targetDir)

        Using archive As New ZipArchive(File.OpenRead(zipFilePath), ZipArchiveMode.Read)
            For Each entry In archive.Entries
                ' The host setting is read again for each entry, upper-cased so the comparison
                ' ignores case.
                Dim allowed = Globals.GetDotNetNukeHostSetting("FileExtensions")

                If String.IsNullOrEmpty(allowed) Then allowed = ""
                allowed = allowed.ToUpper

                ' Zip names use "/", which is turned into the platform separator before resolving.
                targetName = entry.FullName.Replace("/", Path.DirectorySeparatorChar)
                If Not targetName = "" Then
                    targetName = System.IO.Path.GetFullPath(targetDir & targetName)
                    ' For example "../x.txt" under "C:\out\" resolves to "C:\x.txt" and throws.
                    ' Entries extracted before it stay on disk, and the archive is not deleted
                    ' because the exception skips the final delete.
                    If Not targetName.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
                        Throw New Exception(String.Format("{0} is outside the target folder", entry.FullName))
                    End If

                    If checkExtensions Then
                        Dim fileExt As String = System.IO.Path.GetExtension(targetName).Replace(".", "")
                        ' The commas on both sides anchor each match to a whole list item. For
                        ' example, with "JPG,PDF", ",JPG,PDF," contains ",PDF," but not ",PD,".
                        ' Folder entries have no extension and are not checked.
                        If allowed <> "" AndAlso entry.Name <> "" AndAlso InStr(1, "," & allowed & ",", "," & fileExt.ToUpper & ",") = 0 Then
                            Throw New Exception(String.Format("{0} files are not allowed", fileExt))
                        End If
                    End If

                    ' Setting Normal clears read-only so the delete succeeds; ExtractToFile
                    ' without overwrite would throw on an existing file.
                    If File.Exists(targetName) Then
                        File.SetAttributes(targetName, FileAttributes.Normal)
                        File.Delete(targetName)
                    End If

                    ' A folder entry such as "docs/" resolves to "...\docs\", so GetDirectoryName
                    ' yields the folder itself and creates it.
                    If Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(targetName)) Then
                        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(targetName))

                    End If
                    ' Folder entries have an empty Name and are only created as directories above.
                    If Not entry.Name = "" Then entry.ExtractToFile(targetName)

                End If
            Next entry
        End Using
        ' Reached only when every entry was extracted without an exception.
        If deleteAfterUnpack Then File.Delete(zipFilePath)

    End Sub

    ''' <summary>
    ''' The upload is saved as "unzip.zip" inside a new folder under homeDirectoryMapPath, extracted
    ''' there without extension checks, and deleted. The returned folder path ends with a separator.
    ''' </summary>
    Public Shared Function UnzipPostedFile(postedFile As System.Web.HttpPostedFile, homeDirectoryMapPath As String) As String

        Dim path = System.IO.Path.Combine(homeDirectoryMapPath, "_unziptmp_" & Globals.RandomString(5, 7) & Now.Ticks.ToString) & System.IO.Path.DirectorySeparatorChar

        System.IO.Directory.CreateDirectory(path)
        Dim zipFilePath = path & "unzip.zip"
        postedFile.SaveAs(zipFilePath)
        UnzipFile(zipFilePath, path, True)
        Return path
    End Function

    ''' <summary>
    ''' The caller needs ADD on the zip's parent collection, or must be a superuser. This check uses
    ''' user.UserID, while later checks and ownership use the userId parameter.
    ''' </summary>
    Public Shared Sub UnzipZipFile(portalId As Integer, entryId As Integer, userId As Integer, user As Security.DMXUser, useNameAsFolder As Boolean)
        Dim e = EntriesController.GetEntry(portalId, entryId)
        If Welnovel.DNN.Modules.DMX.Security.Permissions.EntryPermissionController.HasEntryPermission(portalId, e.CollectionId, Welnovel.DNN.Modules.DMX.Security.DefaultPermissionTypes.ADD, user.UserID) = True Or user.IsSuperUser Then

        Else
            Throw New Exception("You cannot unzip to a folder you cannot add to")
        End If

        Dim collectionId As Integer = entryId

        ' Without useNameAsFolder, files go into the zip's parent collection and the zip entry's
        ' title is replaced; the entry is hard-deleted after the import.
        If Not useNameAsFolder Then
            collectionId = e.CollectionId
            e.Title = New Guid().ToString
            EntriesController.UpdateEntry(e)
        Else
            ' With useNameAsFolder, the zip entry itself becomes the target collection, so its
            ' permissions are rewritten by CopyPermissionKeyInPermissions before they are copied
            ' to each imported entry.
            e.Permissions = Permissions.EntryPermissionController.CopyPermissionKeyInPermissions(
                portalId, e.Permissions, DefaultPermissionTypes.EDIT, DefaultPermissionTypes.ADD)
            EntriesController.UpdateEntry(e)
        End If
        ' Maps a folder path to its resolved collection id, so each path is walked only once;
        ' paths that hit a segment without add rights are not stored.
        Dim createdCollections As New Dictionary(Of String, Integer)

        Using archive As ZipArchive = New ZipArchive(StorageProvider.Instance(portalId).RetrieveFile(e), ZipArchiveMode.Read)

            For Each z In archive.Entries
                Dim fullname As String = z.FullName
                If Not fullname = "" Then
                    Dim fileName As String = fullname
                    Dim folder As String = ""
                    Dim targetCollectionId As Integer = collectionId

                    ' For example "a/b/c.txt" gives folder "a/b" and fileName "c.txt". "a/b/"
                    ' gives an empty fileName, so the folders are created and no file is imported.
                    If fullname.IndexOf("/") > 0 Then
                        folder = Left(fullname, fullname.LastIndexOf("/"))
                        fileName = Mid(fullname, fullname.LastIndexOf("/") + 2)
                    End If

                    If Not folder = "" Then
                        If Not createdCollections.ContainsKey(folder) Then
                            ' Segments are resolved from the top. A missing title, or one that is
                            ' not a collection, is created with MakeCollection under the previous
                            ' segment.
                            Dim cols = folder.Split("/")
                            For Each c In cols
                                Dim ecol = EntriesController.GetEntryByTitle(portalId, targetCollectionId, c, "", True, False)
                                If ecol Is Nothing OrElse Not ecol.IsCollection Then
                                    targetCollectionId = EntriesController.MakeCollection(portalId, targetCollectionId, c, user, useNameAsFolder)
                                Else
                                    If Not ecol.CanAdd(userId) Then
                                        ' A segment without add rights is not cached, so it is
                                        ' checked again for each entry below it, and the files
                                        ' below it are skipped.
                                        targetCollectionId = -1
                                        Exit For
                                    Else
                                        targetCollectionId = ecol.EntryId
                                    End If
                                End If
                            Next
                            If targetCollectionId > -1 Then createdCollections.Add(folder, targetCollectionId)
                        Else
                            targetCollectionId = createdCollections(folder)
                        End If
                    End If

                    ' Files whose folder resolved to -1 are skipped.
                    If Not fileName = "" AndAlso targetCollectionId > -1 Then

                        Dim action As String = "Add"
                        Dim searchEntryId As Integer = -1
                        Dim existing As EntryInfo = Nothing

                        ' existing receives an entry with this file name in the target collection,
                        ' if there is one.
                        EntriesController.GetEntriesByFilenameInCollection(portalId, targetCollectionId, fileName, existing)
                        ' A same-named entry the user cannot edit blocks the import of this file.
                        If Not existing Is Nothing AndAlso Not existing.CanEdit(userId) Then

                        Else
                            ' Only a same-named entry of the same file type, other than the zip
                            ' itself, is replaced. Otherwise a new entry is added next to it.
                            If Not existing Is Nothing AndAlso
                            existing.EntryType = Globals.GetFileType(portalId, System.IO.Path.GetExtension(fileName)) AndAlso
                            existing.EntryId <> entryId Then
                                searchEntryId = existing.EntryId
                            End If

                            Try
                                Dim tempDir = Welnovel.DNN.Modules.DMX.Common.Paths.GetMappedPath(Welnovel.DNN.Modules.DMX.Common.Paths.PathTypes.TemporaryFiles)
                                ' The temp name embeds the zip file name. The StartsWith check
                                ' throws for a name that resolves outside the temp folder, and the
                                ' outer Catch then skips that file.
                                Dim fn = tempDir & "_temp_" & Format(Now, "yyyyMMdd") & fileName & ".resources"
                                If Not System.IO.Path.GetFullPath(fn).StartsWith(System.IO.Path.GetFullPath(tempDir), StringComparison.OrdinalIgnoreCase) Then
                                    Throw New Exception(String.Format("{0} is outside the temporary folder", fullname))
                                End If
                                If IO.File.Exists(fn) Then
                                    IO.File.SetAttributes(fn, IO.FileAttributes.Normal)
                                    IO.File.Delete(fn)
                                End If
                                ' ExtractToFile does not overwrite, which is why any earlier file
                                ' is deleted first.
                                z.ExtractToFile(fn)

                                Dim newEntry As New EntryInfo With {
                                    .PortalId = portalId,
                                    .CollectionId = targetCollectionId,
                                    .Created = DateAndTime.Now,
                                    .Owner = userId
                                    }
                                newEntry.Permissions = e.Permissions
                                newEntry.Deleted = False
                                ' EntryId and LastVersionId are -1 for a new entry and the
                                ' existing id for a replacement.
                                newEntry.EntryId = searchEntryId
                                newEntry.EntryType = Globals.GetFileType(portalId, System.IO.Path.GetExtension(fileName))

                                newEntry.FileSize = New IO.FileInfo(fn).Length
                                newEntry.LastVersionId = searchEntryId
                                newEntry.LockedUntil = Now
                                newEntry.MD5Hash = Hash.ComputeFileHash(fn)
                                newEntry.OriginalFileName = fileName
                                newEntry.Title = System.IO.Path.GetFileNameWithoutExtension(fileName)

                                If searchEntryId = -1 Then
                                    newEntry.Version = 1
                                Else
                                    ' The value returned by BackupEntry becomes the replacement's
                                    ' version number.
                                    newEntry.Version = EntriesController.BackupEntry(portalId, searchEntryId)
                                    action = "Edit"
                                End If

                                ' Database, search index, log and processors are updated only when
                                ' the storage provider reports success.
                                If StorageProvider.Instance(portalId).StoreFile(newEntry, fn, fileName, True) Then
                                    Dim newId As Integer = searchEntryId
                                    If searchEntryId = -1 Then
                                        newId = EntriesController.AddEntry(newEntry)
                                        DMX.Services.Search.SearchProvider.Instance(portalId).AddDocument(newEntry)
                                    Else
                                        EntriesController.UpdateEntry(newEntry)
                                        DMX.Services.Search.SearchProvider.Instance(portalId).ModifyDocument(newEntry)
                                    End If
                                    Logging.LoggingController.Log(portalId, newId, userId, action)

                                    Try
                                        ' Processors are loaded by their "ControlToLoad" type name
                                        ' for this entry type and are given a clone marked
                                        ' "Imported". A processor failure is logged and does not
                                        ' undo the import.
                                        Dim extensions As System.Data.DataView = Framework.ExtensionController.GetExtensions(portalId, userId, False, newEntry.EntryType, "EntryProcessor.%")
                                        For Each exRow As DataRowView In extensions
                                            Dim path = CType(exRow.Item("ControlToLoad"), String)
                                            Dim eObject As Welnovel.DNN.Modules.DMX.Framework.IEntryProcessor = DotNetNuke.Framework.Reflection.CreateObject(path, path)
                                            Dim ppvalues As New Specialized.NameValueCollection From {
                                                    {"NewVersion", "false"} ' there are no new versions
                                                }
                                            eObject.ProcessEntry(newEntry.Clone, "Imported", ppvalues)
                                        Next
                                    Catch ex As Exception
                                        DotNetNuke.Services.Exceptions.Exceptions.LogException(ex)
                                    End Try
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If
            Next z
        End Using

        ' The zip entry is read again here, after the import loop, before it is changed or
        ' deleted.
        Dim ee = EntriesController.GetEntry(portalId, entryId)

        ' With useNameAsFolder, the stored zip file is deleted, versions are trimmed to one, and
        ' the entry becomes a collection holding the imported files.
        If useNameAsFolder Then
            StorageProvider.Instance(portalId).DeleteFile(portalId, ee)
            ee.OriginalFileName = ""
            ee.EntryType = "Collection"
            ee.Entry = ""
            ee.VersionsToKeep = 1
            EntriesController.RemoveOldVersions(ee)
            ee.Version = 1
            EntriesController.UpdateEntry(ee)
        Else
            ee.HardDelete(Nothing)
        End If

    End Sub
#End Region


End Class
End Namespace
