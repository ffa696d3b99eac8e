' Creates or edits a document entry through an editor control chosen by the entry's extension.
' Page_Load finds the extension, either from the "Type" request parameter for a new entry or from
' the requested entry, and loads that extension's .ascx editor on every request. It fills the
' editor from the entry only on the first request. cmdSave stores the editor's content and then
' either adds, indexes and logs a new entry, or backs up, updates, reindexes, purges and logs an
' existing one. Both paths then redirect to the entry with Command=Core_Edit.
Imports Welnovel.DNN.Modules.DMX.UI
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Entities.Collections
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Common
Imports DotNetNuke.Common
Imports DotNetNuke.Security
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Entities
Imports System.IO
Imports System.Collections.Specialized

Public Class EditContent
    Inherits ModuleBase

    Protected WithEvents trFilename As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents plFilename As Global.DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents txtFilename As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents plContent As Global.DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents plhEditControl As Global.System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents cmdSave As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents cmdCancel As Global.System.Web.UI.WebControls.LinkButton

    ''' <summary>
    ''' Set in Page_Load on every request and read later by cmdSave_Click, which runs after Load.
    ''' </summary>
    Dim _FileType As String = ""
    Dim _editControl As EditorBase

    ''' <summary>
    ''' The editor is re-created on postbacks as well, because cmdSave_Click uses _editControl and a
    ''' control added in code must exist again to receive its posted data.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim extension As ExtensionInfo = Nothing
        ' An EntryId below 1 means a new entry, so the type comes from the request.
        If Me.Query.EntryId < 1 Then
            Dim cParams As NameValueCollection = Request.Params

            CollectionReadExtensions.ReadValue(cParams, "Type", _FileType)

            ' Load Metadata from the file extension declaration
            extension = ExtensionController.GetExtension(_FileType, PortalId)
        Else
            extension = Query.RequestedExtension
            _FileType = extension.ExtensionKey
        End If
        ' Load the Editor Control
        trFilename.Visible = False
        If Not extension Is Nothing Then
            Dim editControlSrc As String = extension.EditControl
            ' Only sources ending in .ascx are loaded. Any other value leaves _editControl as
            ' Nothing, and no editor is added.
            If editControlSrc.ToLower.EndsWith(".ascx") Then
                _editControl = CType(LoadControl(DotNetNuke.Common.Globals.ApplicationPath & "/DesktopModules/" & editControlSrc), EditorBase)
                _editControl.Entry = Query.RequestedEntry
                ' The ID comes from the file name, so it is the same on every request and posted
                ' values map back to the same control.
                _editControl.ID = Path.GetFileNameWithoutExtension(editControlSrc)
            End If

            ' The filename row appears only for new entries whose type begins with "file".
            If _FileType.ToLower.StartsWith("file") And Me.Query.RequestedEntry Is Nothing Then
                trFilename.Visible = True
            End If
        End If
        If Not _editControl Is Nothing Then
            plhEditControl.Controls.Add(_editControl)
        End If

        ' Content is loaded only on the first request so that a postback does not overwrite what
        ' the user typed.
        If Not Page.IsPostBack AndAlso Not _editControl Is Nothing Then
            _editControl.LoadEntry()
        End If
    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Dim EntryId As Integer = Query.EntryId
        If Query.RequestedEntry Is Nothing Then
            Dim filename As String = ""
            If _FileType.ToLower.StartsWith("file") Then
                filename = Me.txtFilename.Text.Trim()
                ' IndexOf > 0 needs a dot after the first character, so ".txt" is treated as
                ' having no extension.
                If (filename.IndexOf(".") > 0) Then
                    ' Mid is 1-based while LastIndexOf is 0-based, so "report.TXT" yields ".txt",
                    ' dot included.
                    Dim extension As String = Mid(filename, filename.LastIndexOf(".") + 1).ToLower()
                    If _editControl.IsExtensionValid(extension) Then
                        ' Truncate filename if extension exists
                        Left(filename, filename.LastIndexOf("."))
                    Else
                        ' Add extension and truncate filename
                        filename = filename + _editControl.DefaultExtension()
                    End If
                Else
                    ' Add extension and truncate filename
                    filename = filename + _editControl.DefaultExtension()
                End If
            End If
            Dim newEntry As New EntryInfo
            With newEntry
                .EntryType = _FileType
                .CollectionId = Me.Query.CollectionId
                .PortalId = Me.PortalId
                .VersionsToKeep = Me.Settings.PortalSettings.Versions
                ' If reading the display name fails, Author is simply left unset and the save goes
                ' on.
                Try
                    .Author = Me.User.DisplayName.Trim()
                Catch ex As Exception
                End Try
                ' Entries with no parent take the portal's root collection permissions. All others
                ' take the parent's default child permissions for this entry type.
                If Query.RequestedEntryParent Is Nothing Then
                    .Permissions = EntryPermissionController.GetRootCollectionPermissions(Me.PortalId)
                Else
                    .Permissions = EntryPermissionController.GetDefaultEntryChildPermissions(Me.PortalId, Query.RequestedEntryParent, .EntryType)
                End If
                ' -1 and the current time mark the new entry as not locked.
                .LockedBy = -1
                .LockedUntil = Now()
                .Owner = Me.UserId()
                ' If the permission set holds an APPROVE key, the entry starts unapproved.
                ' Otherwise it is approved at once.
                If Not .Permissions.ContainsPermissionKey(DefaultPermissionTypes.APPROVE) Then
                    .IsApproved = True
                Else
                    .IsApproved = False
                    ' Permissions does not allow create approved documents. Set approved=false
                End If
                ' Title takes the raw text box value, while OriginalFileName takes the adjusted
                ' name, which stays "" for types not beginning with "file".
                .Title = Me.txtFilename.Text
                .OriginalFileName = filename
            End With
            ' Save Content
            Using stream As Stream = _editControl.GetContent()
                ' Computing the hash reads through the stream, so Seek rewinds it before StoreFile
                ' reads it again. This requires a seekable stream.
                newEntry.FileSize = stream.Length
                newEntry.MD5Hash = Hash.ComputeFileHash(stream)
                stream.Seek(0, SeekOrigin.Begin)

                ' The content is stored before AddEntry. The id that AddEntry returns is used for
                ' logging and for the redirect.
                StorageProvider.Instance(Me.PortalId).StoreFile(newEntry, stream, filename)
            End Using
            ' Create Entry
            EntryId = EntriesController.AddEntry(newEntry)

            ' Index entry for searching 
            SearchProvider.Instance(Me.PortalId).AddDocument(newEntry)
            LoggingController.Log(Me.PortalSettings.PortalId, EntryId, Me.UserId(), "Add")
        Else
            Dim uEntry As EntryInfo = Me.Query.RequestedEntry
            ' The backup runs before the new content is stored, and its returned version number is
            ' assigned to the entry.
            uEntry.Version = EntriesController.BackupEntry(Me.PortalId, uEntry.EntryId)
            ' Save Content
            Using stream As Stream = _editControl.GetContent()
                uEntry.FileSize = stream.Length
                uEntry.MD5Hash = Hash.ComputeFileHash(stream)
                stream.Seek(0, SeekOrigin.Begin)
                ' An edit keeps the entry's existing file name.
                StorageProvider.Instance(Me.PortalId).StoreFile(uEntry, stream, uEntry.OriginalFileName)
            End Using
            If Not uEntry.Permissions.ContainsPermissionKey(DefaultPermissionTypes.APPROVE) Then
                uEntry.IsApproved = True
            Else
                uEntry.IsApproved = False
                ' Permissions does not allow create approved documents. Set approved=false
            End If

            ' Update entry record.
            EntriesController.UpdateEntry(uEntry)

            ' Update Index for searching 
            SearchProvider.Instance(Me.PortalId).ModifyDocument(uEntry)

            ' Purge old versions in storage
            EntriesController.RemoveOldVersions(uEntry)

            LoggingController.Log(Me.PortalSettings.PortalId, uEntry.EntryId, Me.UserId(), "Edit")
        End If

        ' Passing False lets the page finish instead of ending the response at once.
        Response.Redirect(Urls.DMXUrl(EntryId, Me.TabId, Me.ModuleId, "Command=Core_Edit"), False)
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Only -1 returns to the collection. Any other id, including 0, redirects to
        ' Query.EntryId.
        If Me.Query.EntryId = -1 Then
            Response.Redirect(Urls.DMXUrl(Query.CollectionId, Me.TabId, Me.ModuleId), False)
        Else
            Response.Redirect(Urls.DMXUrl(Me.Query.EntryId, Me.TabId, Me.ModuleId), False)
        End If

    End Sub

End Class
