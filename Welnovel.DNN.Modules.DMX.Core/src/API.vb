' Static helpers over EntriesController that find, create and list folder and file entries by
' path. GetFileByPath splits a path into a folder part and a file name. It resolves the folder
' part with GetFolderByPath, then looks up the file name inside that folder with GetFileInFolder.
' AddFolder and AddFile create entries and then reload them with GetEntry, so callers get the
' stored entry rather than just a new id. The class keeps no state between calls.
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Entities
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Entities.Messages
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Subscription

Public Class API

    ''' <summary>
    ''' Finds a direct child of entryId either by the name it was uploaded under or by its title;
    ''' the original-filename lookup passes glbUserNothing as the user.
    ''' </summary>
    Public Shared Function GetFileInFolder(ByVal portalId As Integer,
                                           ByVal entryId As Integer,
                                           ByVal fileName As String,
                                           ByVal locale As String,
                                           ByVal useOriginalFilename As Boolean) As Entries.EntryInfo

        If useOriginalFilename Then
            Return Entries.EntriesController.GetEntryByOriginalFilename(portalId, Common.Globals.glbUserNothing, entryId, fileName, locale, True, True)
        Else
            Return Entries.EntriesController.GetEntryByTitle(portalId, entryId, fileName, locale, True, True)
        End If

    End Function

    Public Shared Function GetFileByPath(ByVal portalId As Integer,
                                         ByVal entryId As Integer,
                                         ByVal filePath As String,
                                         ByVal locale As String,
                                         ByVal useOriginalFilename As Boolean) As Entries.EntryInfo

        Dim targetPath As String = ""
        ' Separates the last segment as the file name. For example, "docs/2020/a.pdf" gives
        ' targetPath "docs/2020" and fileName "a.pdf"; a name with no slash keeps targetPath
        ' empty, so the file is looked for directly under entryId.
        Dim fileName As String = filePath.PathNormalize

        If fileName.IndexOf("/"c) > 0 Then
            ' there's a path specified
            targetPath = fileName.Substring(0, fileName.LastIndexOf("/"c))
            fileName = fileName.Substring(fileName.LastIndexOf("/"c) + 1)
        End If

        ' Missing folders are never created here, so an unknown folder path returns Nothing
        ' instead of a file.
        Dim folder As EntryInfo = GetFolderByPath(portalId, entryId, targetPath, locale, False)
        If folder Is Nothing Then
            Return Nothing
        Else
            Return GetFileInFolder(portalId, folder.EntryId, fileName, locale, useOriginalFilename)
        End If

    End Function

    ''' <summary>
    ''' Walks the path one segment at a time, starting at entryId, and looks up each segment by
    ''' title under the folder found so far. Empty segments from leading, trailing or doubled
    ''' slashes are skipped, so an empty path resolves to entryId itself.
    ''' </summary>
    Public Shared Function GetFolderByPath(ByVal portalId As Integer,
                                           ByVal entryId As Integer,
                                           ByVal folderPath As String,
                                           ByVal locale As String,
                                           ByVal create As Boolean) As EntryInfo

        Dim currentFolderEntryId As Integer = entryId
        ' the path can be provided with windows slashes or unix slashes. normalizes to unix
        folderPath = folderPath.Replace("\", "/")
        ' now splits the path to process its components
        Dim pathComponents() As String = folderPath.Split("/"c)
        For Each part As String In pathComponents
            ' for each folder name, checks if it exists
            If part <> "" Then
                ' Titles are matched with an empty locale; the requested locale is applied only
                ' when the final entry is loaded.
                Dim t As EntryInfo = EntriesController.GetEntryByTitle(portalId, currentFolderEntryId, part, "", False, False)
                If t Is Nothing Then
                    If create Then
                        ' With create set, a missing segment is made as a new collection, and the
                        ' walk continues inside it. For "a/b", when only "a" exists, "b" is
                        ' created under "a".
                        currentFolderEntryId = EntriesController.MakeCollection(portalId, currentFolderEntryId, part, Nothing, True)
                    Else
                        ' folder does not exist and create is not requested
                        Return Nothing
                    End If

                Else
                    ' folder exists, so let's keep going
                    currentFolderEntryId = t.EntryId

                End If
            End If

        Next

        ' The result is reloaded by id, so a folder created during the walk comes back as a full
        ' entry in the requested locale.
        Return EntriesController.GetEntry(portalId, currentFolderEntryId, locale, True, True)

    End Function

    ''' <summary>
    ''' Returns the existing child with the same title unchanged, so newPermissions only apply when
    ''' a folder is actually created.
    ''' </summary>
    Public Shared Function AddFolder(portalId As Integer, folderEntryId As Integer, folderName As String, creatingUser As DotNetNuke.Entities.Users.UserInfo, newPermissions As Security.Permissions.EntryPermissionCollection) As EntryInfo

        Dim existingEntry As EntryInfo
        existingEntry = Entries.EntriesController.GetEntryByTitle(portalId, folderEntryId, folderName, "", False, False)

        If existingEntry Is Nothing Then
            ' the folder does not exist
            Dim newEntryId As Integer = -1
            ' Without permissions, the MakeCollection overload is called without a permission
            ' collection.
            If newPermissions Is Nothing Then
                newEntryId = Entries.EntriesController.MakeCollection(portalId, folderEntryId, folderName, New Security.DMXUser(creatingUser), True)
            Else
                newEntryId = Entries.EntriesController.MakeCollection(portalId, folderEntryId, folderName, New Security.DMXUser(creatingUser), True, newPermissions)

            End If
            ' The new id is reloaded so callers receive the stored entry.
            existingEntry = Entries.EntriesController.GetEntry(portalId, newEntryId, "", True, True)

        End If

        Return existingEntry
    End Function

    Public Shared Function AddFile(ByVal portalId As Integer,
                                  ByVal folderEntryId As Integer,
                                  ByVal file As System.IO.Stream,
                                  ByVal originalFilename As String,
                                  ByVal title As String,
                                  ByVal creatingUser As DotNetNuke.Entities.Users.UserInfo,
                                  ByVal newPermissions As EntryPermissionCollection) As Entries.EntryInfo

        ' A missing title falls back to the file name without its extension, e.g. "report.pdf"
        ' becomes "report".
        If String.IsNullOrEmpty(title) Then
            title = System.IO.Path.GetFileNameWithoutExtension(originalFilename)
        End If

        Dim newEntryId As Integer = Entries.EntriesController.SimplifiedUpload(portalId, folderEntryId, file, originalFilename, title, creatingUser, True)
        Dim fileEntry As EntryInfo
        fileEntry = Entries.EntriesController.GetEntry(portalId, newEntryId, "", True, True)
        ' Permissions are applied in a second update after the upload, and only when the entry
        ' reloads and permissions were supplied; otherwise the entry keeps whatever
        ' SimplifiedUpload gave it.
        If fileEntry IsNot Nothing AndAlso newPermissions IsNot Nothing Then
            fileEntry.Permissions = newPermissions
            Entries.EntriesController.UpdateEntry(fileEntry)
        End If

        Return fileEntry

    End Function

    ''' <summary>
    ''' Passes everything through to GetCollectionContents, which sets totalCount through the ByRef
    ''' parameter alongside the returned page from startRecord to endRecord.
    ''' </summary>
    Public Shared Function GetFolderContents(ByVal portalId As Integer, ByVal collectionId As Integer, ByVal userId As Integer, ByVal userIsAdmin As Boolean, ByVal locale As String, ByVal includePermissions As Boolean, ByVal includeAttributes As Boolean, ByVal includeDeleted As Boolean, ByVal includeHidden As Boolean, ByVal sort As String, ByRef totalCount As Integer, ByVal startRecord As Integer, ByVal endRecord As Integer) As List(Of EntryInfo)
        Return Entries.EntriesController.GetCollectionContents(portalId, collectionId, userId, userIsAdmin, locale, includePermissions, includeAttributes, includeDeleted, includeHidden, sort, totalCount, startRecord, endRecord)
    End Function


End Class
