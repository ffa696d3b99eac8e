Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports Welnovel.DNN.Modules.DMX.UI
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports System.IO
Imports System.Web
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Thumbnails

Namespace Controls.Admin

    ''' <summary>
    ''' Server-side import page built on ScriptPage: it reads its inputs from the request, copies
    ''' every file and subfolder under a server directory into DMX entries and collections, and
    ''' streams a progress line for each step to the browser.
    ''' </summary>
    Public Class ImportExecute
        Inherits ScriptPage

        ''' <summary>
        ''' Each request value is parsed in its own Try, so a missing or malformed value only writes
        ''' an error mark and leaves its default (-1, or "" for the folder) in place. The page then
        ''' builds the template entry, imports the folder recursively and writes a link back, all
        ''' between StartScript and EndScript.
        ''' </summary>
        Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
            MyBase.StartScript()
            Response.Write("<h1>Importing</h1>")
            Utilities.WriteFeedback(HttpContext.Current.Response, 0, "Retrieving Import Settings<br>")
            Dim PortalId As Integer = -1
            Try
                Utilities.WriteFeedback(HttpContext.Current.Response, 1, "PortalId: ")
                PortalId = Integer.Parse(Request.Params("portalid"))
                Utilities.WriteFeedback(HttpContext.Current.Response, PortalId.ToString)
                Utilities.WriteSuccessError(HttpContext.Current.Response, True)
            Catch ex As Exception
                Utilities.WriteSuccessError(HttpContext.Current.Response, False)
            End Try

            Dim ReturnTabId As Integer = -1
            Try
                Utilities.WriteFeedback(HttpContext.Current.Response, 1, "TabId: ")
                ReturnTabId = Integer.Parse(Request.Params("tabid"))
                Utilities.WriteFeedback(HttpContext.Current.Response, ReturnTabId.ToString)
                Utilities.WriteSuccessError(HttpContext.Current.Response, True)
            Catch ex As Exception
                Utilities.WriteSuccessError(HttpContext.Current.Response, False)
            End Try

            Dim ReturnModuleID As Integer = -1
            Try
                Utilities.WriteFeedback(HttpContext.Current.Response, 1, "ModuleId: ")
                ReturnModuleID = Integer.Parse(Request.Params("mid"))
                Utilities.WriteFeedback(HttpContext.Current.Response, ReturnModuleID.ToString)
                Utilities.WriteSuccessError(HttpContext.Current.Response, True)
            Catch ex As Exception
                Utilities.WriteSuccessError(HttpContext.Current.Response, False)
            End Try

            Dim ImportFolder As String = ""
            Try
                Utilities.WriteFeedback(HttpContext.Current.Response, 1, "Directory to import: ")
                ImportFolder = Request.Params("d")
                ' The folder path is HTML-encoded before it is echoed; the raw value is still what
                ' gets passed to ImportDirectory.
                Utilities.WriteFeedback(HttpContext.Current.Response, HttpUtility.HtmlEncode(ImportFolder))
                Utilities.WriteSuccessError(HttpContext.Current.Response, True)
            Catch ex As Exception
                Utilities.WriteSuccessError(HttpContext.Current.Response, False)
            End Try

            Dim ImportCollectionID As Integer = -1
            Try
                Utilities.WriteFeedback(HttpContext.Current.Response, 1, "Collection to import to: ")
                ImportCollectionID = Integer.Parse(Request.Params("c"))
                Utilities.WriteFeedback(HttpContext.Current.Response, ImportCollectionID.ToString)
                Utilities.WriteSuccessError(HttpContext.Current.Response, True)
            Catch ex As Exception
                Utilities.WriteSuccessError(HttpContext.Current.Response, False)
            End Try

            ' PS is built from the parsed PortalId and only supplies the upload path passed down
            ' to ImportDirectory.
            Dim PS As New PortalSettings(PortalId)

            Dim Permissions As EntryPermissionCollection

            ' Collection id 0 targets the root, so the root's permissions for the administrator
            ' role are used. Any other id takes the permissions of that existing collection.
            If ImportCollectionID = 0 Then
                Permissions = EntryPermissionController.GetRootCollectionPermissions(PortalId, PortalSettings.AdministratorRoleId)
            Else
                Dim ImportCollection As EntryInfo = EntriesController.GetEntry(PortalSettings.PortalId, ImportCollectionID)
                ' An unknown collection ends the page here, so neither the finish message nor the
                ' return link is written.
                If ImportCollection Is Nothing Then Exit Sub
                Utilities.WriteFeedback(HttpContext.Current.Response, 0, "Importing to " & ImportCollection.Title & "<br>")
                Permissions = ImportCollection.Permissions
            End If

            ' This one EntryInfo is the template for every entry the import creates.
            ' ImportDirectory overwrites its per-file fields and keeps the rest, such as author,
            ' owner, permissions and approval.
            Dim TemplateEntry As New EntryInfo
            With TemplateEntry
                .Author = User.DisplayName
                .CollectionId = ImportCollectionID
                .Deleted = False
                .IsApproved = True
                .Keywords = ""
                .Created = Now
                .Owner = User.UserID
                .Permissions = Permissions
                .PortalId = PortalSettings.PortalId
                .Remarks = ""
                .Version = 1

                ' The storage provider id is resolved once per import, and every new entry
                ' inherits it from the template.
                .StorageProviderID = StorageProvider.Instance(PortalId).ProviderID
            End With
            ImportDirectory(PortalSettings.PortalId, PS.UploadPath, TemplateEntry, ImportFolder, ImportCollectionID)
            Utilities.WriteFeedback(HttpContext.Current.Response, 0, "Finished Importing Content<br>")
            ' The return link uses the parsed tabid, which is -1 when that parameter failed to
            ' parse.
            Response.Write("<br><br><h2><a href='" & ResolveUrl("~/Default.aspx?tabid=" & ReturnTabId) & "'>Click Here To Return To DMX</a></h2><br><br>")
            EndScript()
        End Sub


        ''' <summary>
        ''' Files are processed first, then subfolders, depth-first through recursion with the
        ''' matching collection's id. TemplateEntry is a single shared object that is mutated in
        ''' place. Each assignment therefore carries into later files and folders, including ones in
        ''' parent folders after a recursive call returns. Fields not set in a branch keep whatever
        ''' the previous file or folder left in them.
        ''' </summary>
        Public Sub ImportDirectory(ByVal PortalId As Integer, ByVal UploadPath As String, ByRef TemplateEntry As EntryInfo, ByVal Path As String, ByVal CollectionId As Integer)
            Dim di As New DirectoryInfo(Path)
            For Each fi As FileInfo In di.GetFiles()
                ' Skips any path containing ".AppleFileInfo", names beginning with "~", and empty
                ' files. Because `And` is used, all three tests are always evaluated.
                If fi.FullName.IndexOf(".AppleFileInfo") < 0 And Not fi.Name.StartsWith("~") And fi.Length > 0 Then
                    Utilities.WriteFeedback(HttpContext.Current.Response, 1, "Importing " & fi.FullName & ": ")
                    Try
                        Dim title As String = System.IO.Path.GetFileNameWithoutExtension(fi.Name)
                        Dim currentEntry As EntryInfo = Nothing
                        ' currentEntry starts as Nothing. If it is still Nothing after the
                        ' filename lookup in this collection, the file is treated as new;
                        ' otherwise it is a candidate update.
                        EntriesController.GetEntriesByFilenameInCollection(PortalId, CollectionId, fi.Name, currentEntry)
                        If currentEntry Is Nothing Then
                            With TemplateEntry
                                .CollectionId = CollectionId
                                .Title = title
                                ' Mid(…, 2) drops the leading dot, so ".pdf" becomes "pdf" before
                                ' the extension lookup.
                                .EntryType = GetFileType(PortalId, Mid(Convert.ToString(fi.Extension), 2))
                                .FileSize = fi.Length
                                .OriginalFileName = fi.Name
                                .Created = Now()
                                .MD5Hash = Hash.ComputeFileHash(fi.FullName)
                            End With
                            ' The file is stored before the entry is added, so a storage failure
                            ' throws to the per-file Catch and no entry row is created.
                            If Not StorageProvider.Instance(PortalId).StoreFile(TemplateEntry, fi.FullName, fi.FullName, False) Then
                                Throw New Exception("Could Not Store File")
                            End If
                            ' AddEntry's returned id is written into the shared template, so the
                            ' search index, the log and the processors all see the new id.
                            TemplateEntry.EntryId = EntriesController.AddEntry(TemplateEntry)
                            SearchProvider.Instance(PortalId).AddDocument(TemplateEntry)
                            LoggingController.Log(PortalId, TemplateEntry.EntryId, User.UserID, "Import")

                            Try
                                ' Each registered "EntryProcessor.%" extension for this entry type
                                ' is instantiated by reflection from its ControlToLoad type name
                                ' and given a clone, so processors cannot alter the shared
                                ' template.
                                For Each row As DataRowView In ExtensionController.GetExtensions(PortalId, PortalSettings.AdministratorId, False, TemplateEntry.EntryType, "EntryProcessor.%")
                                    Dim controlToLoad As String = row("ControlToLoad")
                                    Dim EntryProcessor As IEntryProcessor = DirectCast(DotNetNuke.Framework.Reflection.CreateObject(controlToLoad, controlToLoad), IEntryProcessor)
                                    Dim Parameters As New Specialized.NameValueCollection
                                    EntryProcessor.ProcessEntry(TemplateEntry.Clone, "Imported", Parameters)
                                Next
                            Catch ex As Exception
                                DotNetNuke.Services.Exceptions.Exceptions.LogException(ex)
                            End Try
                            Utilities.WriteSuccessError(HttpContext.Current.Response, True)
                        Else
                            ' A file whose hash equals the stored MD5Hash is unchanged and
                            ' skipped. Otherwise the current version is backed up and replaced.
                            Dim cleanMD5 As String = Hash.ComputeFileHash(fi.FullName)
                            If cleanMD5 = currentEntry.MD5Hash Then
                                Utilities.WriteFeedback(HttpContext.Current.Response, " skipped")
                                Utilities.WriteSuccessError(HttpContext.Current.Response, True)
                            Else
                                ' BackupEntry's return value becomes the entry's new Version
                                ' before the updated file is stored.
                                currentEntry.Version = EntriesController.BackupEntry(PortalId, currentEntry.EntryId)
                                With currentEntry
                                    .FileSize = fi.Length
                                    .OriginalFileName = fi.Name
                                    .MD5Hash = cleanMD5
                                End With

                                If Not StorageProvider.Instance(PortalId).StoreFile(currentEntry, fi.FullName, fi.FullName, False) Then
                                    Throw New Exception("Could Not Store File")
                                End If

                                ' The entry is moved to the current storage provider, since the
                                ' new content was just stored there.
                                currentEntry.StorageProviderID = StorageProvider.Instance(PortalId).ProviderID
                                EntriesController.UpdateEntry(currentEntry, False, False, False, False)
                                SearchProvider.Instance(PortalId).AddDocument(currentEntry)
                                LoggingController.Log(PortalId, currentEntry.EntryId, User.UserID, "Import")

                                Try
                                    For Each row As DataRowView In ExtensionController.GetExtensions(PortalId, PortalSettings.AdministratorId, False, currentEntry.EntryType, "EntryProcessor.%")
                                        Dim controlToLoad As String = row("ControlToLoad")
                                        Dim EntryProcessor As IEntryProcessor = DirectCast(DotNetNuke.Framework.Reflection.CreateObject(controlToLoad, controlToLoad), IEntryProcessor)
                                        Dim Parameters As New Specialized.NameValueCollection
                                        EntryProcessor.ProcessEntry(currentEntry.Clone, "Imported", Parameters)
                                    Next
                                    ' Thumbnails are regenerated from the imported file itself. A
                                    ' failure here is logged like a processor failure.
                                    ThumbnailController.ProcessUploadedThumbnails(currentEntry.Clone, fi.FullName)
                                Catch ex As Exception
                                    DotNetNuke.Services.Exceptions.Exceptions.LogException(ex)
                                End Try
                                Utilities.WriteSuccessError(HttpContext.Current.Response, True)
                            End If
                        End If
                    Catch ex As Exception
                        ' Any exception while hashing, storing or adding reports failure for this
                        ' file only, and the loop moves on to the next file.
                        Utilities.WriteSuccessError(HttpContext.Current.Response, False)
                    End Try
                End If
            Next
            For Each d As DirectoryInfo In di.GetDirectories
                Utilities.WriteFeedback(HttpContext.Current.Response, 1, "Importing directory " & d.FullName & "<br />")
                ' A subfolder maps to an existing entry with the same title in the current
                ' collection, if one is found. Otherwise a new Collection entry is created for it.
                Dim collection As EntryInfo = EntriesController.GetEntryByTitle(PortalId, CollectionId, d.Name, "", False, False)
                If collection Is Nothing Then
                    ' CollectionId is reset for every folder, because a recursive call for an
                    ' earlier sibling folder may have left the template pointing deeper in the
                    ' tree.
                    With TemplateEntry
                        .CollectionId = CollectionId
                        .Title = d.Name
                        .Entry = ""
                        .EntryType = "Collection"
                        .FileSize = 0
                        .OriginalFileName = ""
                        .Created = Now
                    End With
                    Try
                        Utilities.WriteFeedback(HttpContext.Current.Response, 1, "Creating folder " & d.Name & ": ")
                        TemplateEntry.EntryId = EntriesController.AddEntry(TemplateEntry)
                        SearchProvider.Instance(PortalId).AddDocument(TemplateEntry)
                        LoggingController.Log(PortalId, TemplateEntry.EntryId, User.UserID, "Import")
                        Utilities.WriteSuccessError(HttpContext.Current.Response, True)
                        ' The recursion only happens if the collection was created, so a failed
                        ' AddEntry skips that whole subtree. Errors thrown at the folder level
                        ' inside the recursive call also land in this Catch.
                        ImportDirectory(PortalId, UploadPath, TemplateEntry, d.FullName, TemplateEntry.EntryId)
                    Catch ex As Exception
                        Utilities.WriteSuccessError(HttpContext.Current.Response, False)
                    End Try
                Else
                    ImportDirectory(PortalId, UploadPath, TemplateEntry, d.FullName, collection.EntryId)
                End If
            Next
        End Sub


        ''' <summary>
        ''' Finds the public "File.*" extension whose semicolon-separated Custom list contains the
        ''' extension, and returns "File.Unknown" when none matches. If several match, the first row
        ''' in the view's order is returned.
        ''' </summary>
        Public Function GetFileType(ByVal PortalId As Integer, ByVal FileExtension As String) As String
            Dim t As DataTable = DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(Welnovel.DNN.Modules.DMX.Data.DataProvider.Instance().GetExtensionsByPortal(PortalId))
            ' Turning off case sensitivity makes the LIKE filter match "PDF" against a Custom list
            ' containing "pdf".
            t.CaseSensitive = False
            ' Single quotes are doubled because the value is spliced into the RowFilter string
            ' literal below.
            FileExtension = FileExtension.Replace(".", "").Replace("'", "''")
            Dim v As New DataView(t)
            ' Wrapping both sides in semicolons matches whole list items only. For example, Custom
            ' "doc;docx" becomes ";doc;docx;". That string matches '%;docx;%', while "do"
            ' ('%;do;%') does not match it.
            v.RowFilter = "ExtensionKey LIKE 'File.%' AND ';' + Custom + ';' LIKE '%;" & FileExtension & ";%' AND IsPrivate=0"
            If v.Count = 0 Then
                Return "File.Unknown"
            Else
                Return v(0)("ExtensionKey")
            End If
        End Function

    End Class

End Namespace
