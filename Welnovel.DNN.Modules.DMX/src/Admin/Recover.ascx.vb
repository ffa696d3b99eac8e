' Shows entries held in the recycling folder as a checkbox tree and restores the ones the user
' ticks. DataBind reads every deleted-entry config file through LoadConfigFiles. It hangs each
' entry under its deleted parent, or under a chain of plain nodes rebuilt from its live parent's
' path, and gives each node the ID "ent" plus the entry id. cmdImport_Click reloads the same files
' so it works on fresh state. RecoverNode then walks the tree from the roots with parent id 0,
' re-adding ticked entries and passing their new ids down to their children, and the tree is
' rebuilt afterwards.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Web.UI.WebControls
Imports ComponentArt.Web.UI

Imports DotNetNuke.Entities
Imports dn = DotNetNuke.Common
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Web.Client.ClientResourceManagement
Imports DotNetNuke.Web.Client
Imports DotNetNuke.Framework.JavaScriptLibraries

Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports Welnovel.DNN.Modules.DMX.Services.Recovery

Namespace Admin
Public Class Recover
    Inherits Welnovel.DNN.Modules.DMX.Framework.AdminPanel

    Protected WithEvents tvDocuments As ComponentArt.Web.UI.TreeView
    Protected WithEvents cmdCancel As LinkButton
    Protected WithEvents cmdImport As LinkButton
    Public Overrides ReadOnly Property RequiredPermission As String
        Get
            Return "DOCADMIN"
        End Get
    End Property

#Region "Form Event Handlers"

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init

        ' With composite files on, the script URL carries no query string; otherwise the module
        ' version is appended, so the URL changes whenever the version does.
        If Settings.HostSettings.CrmEnableCompositeFiles Then
            Page.ClientScript.RegisterClientScriptInclude("recover", ResolveUrl("~/DesktopModules/Welnovel/DMX/js/Recover.js"))
        Else
            Page.ClientScript.RegisterClientScriptInclude("recover", ResolveUrl("~/DesktopModules/Welnovel/DMX/js/Recover.js?_=" & Settings.Configuration.DmxVersion))
        End If

        JavaScript.RequestRegistration(CommonJs.jQueryUI)
    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Bound only on the first request, so a postback does not rebuild the tree before the
            ' click handler reads which nodes are ticked.
            If Not Page.IsPostBack Then

                DataBind()

            End If

        Catch ex As Exception
            'Module failed to load
            Exceptions.ProcessModuleLoadException(Me, ex)
        End Try


    End Sub

    Private Sub cmdImport_Click(sender As Object, e As System.EventArgs) Handles cmdImport.Click

        ' A fresh list is read from disk rather than reusing the one DataBind built, since
        ' RecoverNode rewrites these objects' parent ids and config files as it goes.
        Dim RecoverList As New Dictionary(Of Integer, DeletedEntry)
        Dim path = Paths.GetMappedPath(Paths.PathTypes.Recycling)
        Call LoadConfigFiles(RecoverList, path)

        Dim nd As TreeViewNode
        ' Root nodes are walked with parent id 0, so a ticked root entry is restored with
        ' CollectionId 0.
        For Each nd In tvDocuments.Nodes
            Call RecoverNode(nd, 0, RecoverList)
        Next

        ' Rebinding drops the restored entries, whose config files have now been deleted.
        DataBind()

    End Sub


    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Response.Redirect(dn.Globals.NavigateURL(), False)
    End Sub

    Public Overrides Sub DataBind()
        tvDocuments.Nodes.Clear()

        Dim RecoverList As New Dictionary(Of Integer, DeletedEntry)
        Dim path = Paths.GetMappedPath(Paths.PathTypes.Recycling)
        Call LoadConfigFiles(RecoverList, path)

        Dim RemoveList As New List(Of Integer)

        ' Repeats passes over the list until every entry is placed. An entry whose parent is also
        ' deleted waits until that parent has been placed, so a chain of deleted collections can
        ' need one pass per level.
        Do While RemoveList.Count < RecoverList.Count
            For Each de As DeletedEntry In RecoverList.Values
                If Not RemoveList.Contains(de.EntryId) Then
                    If RecoverList.ContainsKey(de.CollectionId) Then
                        If RemoveList.Contains(de.CollectionId) Then
                            Dim nd As TreeViewNode = tvDocuments.FindNodeById("ent" & de.CollectionId.ToString)
                            If nd IsNot Nothing Then
                                Call AddDeletedFileToNode(nd, de)
                                RemoveList.Add(de.EntryId)
                            End If
                        End If
                    Else
                        ' The parent still exists, so its Path, a ';'-separated list of ids, is
                        ' replayed as plain nodes without checkboxes, reusing any already built.
                        ' For Path "0;12;34", "0" is skipped, ent12 is added at the root and ent34
                        ' beneath it, and the deleted entry then goes under ent34.
                        Dim ei = EntriesController.GetEntry(PortalId, de.CollectionId)
                        Dim nd As TreeViewNode = Nothing
                        If ei IsNot Nothing Then
                            For Each s As String In ei.Path.Split(";"c)
                                If IsNumeric(s) AndAlso s <> "0" Then
                                    If tvDocuments.FindNodeById("ent" & s) IsNot Nothing Then
                                        nd = tvDocuments.FindNodeById("ent" & s)
                                    Else
                                        Dim newNode As New TreeViewNode
                                        With newNode
                                            Dim pathEntry = EntriesController.GetEntry(PortalId, Integer.Parse(s))
                                            .ID = "ent" & s
                                            .Text = pathEntry.Title
                                            .ShowCheckBox = False
                                            If nd Is Nothing Then
                                                tvDocuments.Nodes.Add(newNode)
                                            Else
                                                nd.Nodes.Add(newNode)
                                            End If
                                            nd = newNode
                                        End With
                                    End If
                                End If
                            Next
                        End If

                        ' If the parent entry was not found, nd stays Nothing and the deleted
                        ' entry is added at the root.
                        Call AddDeletedFileToNode(nd, de)
                        RemoveList.Add(de.EntryId)

                    End If

                End If
            Next
        Loop
    End Sub

    Public Property FileTypes As Dictionary(Of String, Framework.ExtensionInfo)
        Get
            ' Built once per control instance from the portal's extensions, keeping only keys that
            ' start with Collection, File or Hyperlink. AddDeletedFileToNode indexes it by entry
            ' type, so an entry of any other type throws KeyNotFoundException there.
            If _fileTypes Is Nothing Then
                _fileTypes = New Dictionary(Of String, Framework.ExtensionInfo)
                For Each ext As Framework.ExtensionInfo In ExtensionController.GetExtensionsByPortal(PortalId)
                    If ext.ExtensionKey.StartsWith("Collection") Or ext.ExtensionKey.StartsWith("File") Or ext.ExtensionKey.StartsWith("Hyperlink") Then
                        _fileTypes.Add(ext.ExtensionKey, ext)
                    End If
                Next
            End If
            Return _fileTypes
        End Get
        Set(value As Dictionary(Of String, Framework.ExtensionInfo))
            _fileTypes = value
        End Set
    End Property
    Dim _fileTypes As Dictionary(Of String, Framework.ExtensionInfo)

    Public Sub RecoverNode(ByRef node As TreeViewNode, ByVal CollectionId As Integer, recoverList As Dictionary(Of Integer, DeletedEntry))
        ' Node IDs are "ent" followed by the id, so Mid from the fourth character gives the
        ' number: "ent57" yields 57. For a deleted node this is its old id and the key into
        ' recoverList.
        Dim entryId = Integer.Parse(Mid(node.ID, 4))

        ' Only deleted entries have checkboxes. The restored entry goes under the CollectionId the
        ' caller passed, which is the new or live id of its tree parent, and it takes that
        ' parent's default child permissions.
        If node.ShowCheckBox AndAlso node.Checked Then
            Dim de = recoverList(entryId)
            Dim ei As New EntryInfo
            With ei
                .CollectionId = CollectionId
                .Title = de.GetValue("Title")
                .Author = de.GetValue("Author")
                .Keywords = de.GetValue("Keywords")
                .Remarks = de.GetValue("Remarks")
                .Entry = de.GetValue("Entry")
                .FileSize = CType(de.GetValue("FileSize"), Integer)
                .EntryType = de.EntryType
                .Owner = CType(de.GetValue("Owner"), Integer)
                .PortalId = PortalId
                .Version = CType(de.GetValue("Version"), Integer)
                .Created = CType(de.GetValue("Created"), Date)
                .OriginalFileName = de.GetValue("OriginalFilename")
                .Permissions = Security.Permissions.EntryPermissionController.GetDefaultEntryChildPermissions(PortalId, CollectionId, .EntryType)
            End With

            ' A file's content sits beside its config as a ".resources" file. If storing it fails,
            ' the method returns before adding the entry, so neither this entry nor anything
            ' beneath it is restored. A leftover copy that cannot be deleted is ignored.
            If de.EntryType.StartsWith("File") Then
                'Copy Resource File
                If Not StorageProvider.Instance(PortalId).StoreFile(ei, de.GraveyardFile & ".resources", ei.OriginalFileName, False) Then
                    Exit Sub
                Else
                    Try
                        System.IO.File.Delete(de.GraveyardFile & ".resources")
                    Catch ex As Exception

                    End Try
                End If
            End If

            ' The old id is kept to find deleted entries that still name it as their parent.
            Dim oldEntryId = entryId
            ' From here entryId is the new id, so the children visited below are restored under the
            ' restored entry.
            entryId = EntriesController.AddEntry(ei)

            'Fix all other config files that have this collection as a parent
            For Each df As DeletedEntry In recoverList.Values
                ' Each such entry gets the new parent id both in memory and in its config file on
                ' disk, so one left unticked now will still be restored under the restored parent
                ' later.
                If df.CollectionId = oldEntryId Then
                    df.Xml.SelectSingleNode("entry/collectionid").InnerText = entryId.ToString
                    df.Xml.Save(df.GraveyardFile & ".config")
                    df.CollectionId = entryId
                End If
            Next

            'Remove config file
            Try
                ' Removing the config file takes the entry out of the recycling list on the next
                ' bind; a failed delete is ignored.
                System.IO.File.Delete(de.GraveyardFile & ".config")
            Catch ex As Exception

            End Try

        End If

        ' Children of non-checkbox nodes get this node's own id as their parent. For an ancestor
        ' that still exists, that is its live entry id. Children of an unchecked deleted entry get
        ' that entry's parent id instead.
        If node.ShowCheckBox AndAlso Not node.Checked Then
            entryId = CollectionId
        End If
        For Each n As TreeViewNode In node.Nodes
            Call RecoverNode(n, entryId, recoverList)
        Next

    End Sub

    Public Sub AddDeletedFileToNode(ByRef node As TreeViewNode, df As DeletedEntry)
        Dim n As New TreeViewNode
        Dim img = FileTypes(df.EntryType).Icon16

        With n
            ' The "ent" prefix matches what DataBind searches for and what RecoverNode strips off.
            .ID = "ent" & df.EntryId.ToString
            .ShowCheckBox = True
            If df.EntryType.StartsWith("File") Then
                .Text = df.GetValue("originalfilename")
            Else
                .Text = df.GetValue("Title")
            End If
            ' Appends the creation date in short date form; GetADate is given Date.MinValue as its
            ' fallback.
            .Text &= String.Format(" ({0:d})", Common.Globals.GetADate(df.GetValue("Created"), Date.MinValue))
            ' The localized Item.ToolTip format receives the deletion time as {0} and the deleting
            ' user as {1}.
            .ToolTip = String.Format(Localization.GetString("Item.ToolTip", LocalResourceFile), df.Deleted, df.DeletedBy)
            If df.EntryType.StartsWith("Hyperlink") Then
                .ImageUrl = "Hyperlink.gif"
            ElseIf df.EntryType.StartsWith("Collection") Then
                .ImageUrl = "folder.png"
            Else
                .ImageUrl = "document.png"
            End If
        End With

        If node Is Nothing Then
            tvDocuments.Nodes.Add(n)
        Else
            node.Nodes.Add(n)
        End If

    End Sub

    Public Sub LoadConfigFiles(ByRef list As Dictionary(Of Integer, DeletedEntry), path As String)

        ' Scans this folder's config files, then recurses into every subfolder, so the whole
        ' recycling tree is read.
        For Each configfile In IO.Directory.GetFiles(path, "*.config")

            Try
                Dim df As New DeletedEntry(configfile)
                ' A config is listed only when its EntryId equals its LastVersionId, so each entry
                ' appears once, as its latest version. Unreadable files are skipped by the empty
                ' Catch. A second file with an id already in the list is skipped the same way,
                ' because Add throws on a duplicate key.
                If df.EntryId = CType(df.GetValue("LastVersionId"), Integer) Then
                    list.Add(df.EntryId, df)
                End If
            Catch ex As Exception

            End Try

        Next

        For Each dr As String In IO.Directory.GetDirectories(path)
            Call LoadConfigFiles(list, dr)
        Next

    End Sub

    Dim appFullPath As String = dn.Globals.ResolveUrl("~/")

#End Region


End Class
End Namespace
