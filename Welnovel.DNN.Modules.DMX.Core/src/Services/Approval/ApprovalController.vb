' Approves documentation entries and exposes the two approval queues to the module's navigation
' tree and grid. The shared methods parse a list of entry references, check the approve permission
' per entry, mark each entry approved, save it through EntriesController and log the action. As an
' IContentProvider it adds a root node for items awaiting the user's approval and another for the
' user's own unapproved items, each only when the data provider returns at least one row. The grid
' later receives the node ID and loads the matching rows.
Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Common.Internals
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Entities.Navigation
Imports Welnovel.DNN.Modules.DMX.Entities.Modules
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports Welnovel.DNN.Modules.DMX.UI
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Security
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Services.Search

Namespace Services.Approval

  Public Class ApprovalController
    Implements IContentProvider

#Region "Public Shared Methods"

    ''' <summary>
    ''' Accepts IDs separated by commas or semicolons, each either plain digits or prefixed with
    ''' "ent". Entries the user may not approve are skipped without error, and superusers bypass the
    ''' permission check.
    ''' </summary>
    Public Shared Sub ApproveEntryList(ByVal PortalId As Integer, ByVal User As DMXUser, ByVal entryList As String)

      ' Commas become semicolons so both separators split the same way, e.g. "12,ent7;9" yields
      ' 12, 7 and 9.
      entryList = entryList.Replace(",", ";")
      For Each strEntry As String In entryList.Split(";"c)
        Dim EntryId As Integer = -1
        If IsNumeric(strEntry) Then
          EntryId = Integer.Parse(strEntry)
        ElseIf strEntry.StartsWith("ent") Then
          ' Mid is 1-based, so starting at position 4 drops the three-letter prefix: "ent42" gives
          ' 42.
          EntryId = Integer.Parse(Mid(strEntry, 4))
        End If
        ' Empty tokens, such as one left by a trailing separator, match neither form and stay at
        ' -1, so they are ignored.
        If EntryId > -1 Then
          'Could have all rights...
          If User.IsSuperUser OrElse EntryPermissionController.HasEntryPermission(PortalId, EntryId, DefaultPermissionTypes.APPROVE, User.UserID) Then
            'Set entry to approved
            ApproveEntry(PortalId, User, EntryId)

          End If

        End If
      Next

    End Sub

    ''' <summary>
    ''' Loads the entry and hands it to the overload below; an ID that yields no entry is ignored
    ''' there.
    ''' </summary>
    Public Shared Sub ApproveEntry(ByVal PortalId As Integer, ByVal User As DMXUser, ByVal EntryId As Integer)

      Dim Entry As EntryInfo = EntriesController.GetEntry(PortalId, EntryId)
      ApproveEntry(PortalId, User, Entry)

    End Sub

    Public Shared Sub ApproveEntry(ByVal PortalId As Integer, ByVal User As DMXUser, ByVal Entry As EntryInfo)

      ' A Nothing entry causes no update and no log record.
      If Not Entry Is Nothing Then
        Entry.IsApproved = True
        EntriesController.UpdateEntry(Entry)

        ' The log call follows the update, so if UpdateEntry throws, no "Approve" record is
        ' written.
        LoggingController.Log(PortalId, Entry.EntryId, User.UserID, "Approve")

      End If

    End Sub

    ''' <summary>
    ''' Reports whether at least one entry awaits approval by this user in the current thread's
    ''' culture. Reading one row is enough, and the Using block disposes the reader.
    ''' </summary>
    Public Shared Function HasContentToApprove(ByRef PortalId As Integer, ByVal UserId As Integer) As Boolean

      Using dr As IDataReader = DataProvider.Instance().GetNonApprovedItems(PortalId, UserId, System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        If dr Is Nothing Then Return False

        Return dr.Read()

      End Using


    End Function

    ''' <summary>
    ''' Same check as above, run against the user's own unapproved entries; GetRootNodes uses it to
    ''' decide whether to show the second queue node.
    ''' </summary>
    Public Shared Function HasUnapprovedContent(ByRef PortalId As Integer, ByVal UserId As Integer) As Boolean

      Using dr As IDataReader = DataProvider.Instance().GetNonApprovedOwnedItems(PortalId, UserId, System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        If dr Is Nothing Then Return False

        Return dr.Read()

      End Using

    End Function

#End Region

#Region "IContentProvider"

    ''' <summary>
    ''' This provider adds no child nodes; its content appears through the root nodes and the grid
    ''' below.
    ''' </summary>
    Public Sub AddContentsToTreeNode(ByRef Portal As DotNetNuke.Entities.Portals.PortalSettings, ByVal TabId As Integer, ByVal ModuleId As Integer, ByRef ModuleSettings As ModuleSettings, ByVal User As DMXUser, ByVal UserIsAdmin As Boolean, ByVal ParentId As String, ByRef parentTree As ComponentArt.Web.UI.TreeView, ByRef parentNode As ComponentArt.Web.UI.TreeViewNode, ByRef selectedNodeChain As Hashtable) Implements IContentProvider.AddContentsToTreeNode

    End Sub

    ''' <summary>
    ''' NodeId is the node ID assigned in GetRootNodes. Any other ID yields Nothing, and any
    ''' exception is logged and also yields Nothing.
    ''' </summary>
    Public Function GetGridContents(ByRef Portal As DotNetNuke.Entities.Portals.PortalSettings, ByVal TabId As Integer, ByVal ModuleId As Integer, ByRef ModuleSettings As ModuleSettings, ByVal User As DMXUser, ByVal UserIsAdmin As Boolean, ByVal NodeId As String) As Object Implements IContentProvider.GetGridContents
      Try
        Select Case NodeId
          Case "nonapproveditems"
            ' The reader is converted to a DataTable and wrapped in a view with no row filter,
            ' sorted by the module's default sort order.
            Dim dvContents As New DataView(DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(DataProvider.Instance().GetNonApprovedItems(Portal.PortalId, User.UserID, System.Threading.Thread.CurrentThread.CurrentCulture.Name)), "", ModuleSettings.DefaultSortOrder, DataViewRowState.CurrentRows)
            Return dvContents
          Case "nonapprovedowneditems"
            Dim dvContents As New DataView(DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(DataProvider.Instance().GetNonApprovedOwnedItems(Portal.PortalId, User.UserID, System.Threading.Thread.CurrentThread.CurrentCulture.Name)), "", ModuleSettings.DefaultSortOrder, DataViewRowState.CurrentRows)
            Return dvContents
          Case Else
            Return Nothing
        End Select
      Catch e As Exception
        DotNetNuke.Services.Exceptions.Exceptions.LogException(e)
        Return Nothing
      End Try

    End Function

    Public Function GetRootNodes(ByRef Portal As DotNetNuke.Entities.Portals.PortalSettings, ByVal TabId As Integer, ByVal ModuleId As Integer, ByVal RootId As Integer, ByRef ModuleSettings As ModuleSettings, ByVal User As DMXUser, ByVal UserIsAdmin As Boolean) As System.Collections.Generic.List(Of ComponentArt.Web.UI.TreeViewNode) Implements IContentProvider.GetRootNodes

      Dim lstContentNavigationNodes As New List(Of ComponentArt.Web.UI.TreeViewNode)

      ' The approval-queue node is created only when the query finds a row.
      If HasContentToApprove(Portal.PortalId, User.UserID) Then
        'Create mandatory items node
        Dim nodNonApprovedItems As New ComponentArt.Web.UI.TreeViewNode
        nodNonApprovedItems.Text = DotNetNuke.Services.Localization.Localization.GetString("NonApprovedItems", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
        nodNonApprovedItems.ImageUrl = "spacer.gif"
        nodNonApprovedItems.RowCssClass = "TreeNode dmxicon-16-unapproveditems-png"
        nodNonApprovedItems.Expanded = True
        nodNonApprovedItems.Enabled = False
        ' This ID is the key that GetGridContents matches to load the queue rows.
        nodNonApprovedItems.ID = "nonapproveditems"
        nodNonApprovedItems.DraggingEnabled = False
        nodNonApprovedItems.DroppingEnabled = False
        lstContentNavigationNodes.Add(nodNonApprovedItems)
      End If

      ' The owned-items node is checked only for signed-in users, whose UserID is above -1.
      If User.UserID > -1 Then
        If HasUnapprovedContent(Portal.PortalId, User.UserID) Then
          'Create mandatory items node
          Dim nodNonApprovedItems As New ComponentArt.Web.UI.TreeViewNode
          nodNonApprovedItems.Text = DotNetNuke.Services.Localization.Localization.GetString("NonApprovedOwnedItems", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
          nodNonApprovedItems.ImageUrl = "spacer.gif"
          nodNonApprovedItems.RowCssClass = "TreeNode dmxicon-16-unapproveditems-png"
          nodNonApprovedItems.Expanded = True
          nodNonApprovedItems.Enabled = False
          ' Matches the second case in GetGridContents.
          nodNonApprovedItems.ID = "nonapprovedowneditems"
          nodNonApprovedItems.DraggingEnabled = False
          nodNonApprovedItems.DroppingEnabled = False
          lstContentNavigationNodes.Add(nodNonApprovedItems)
        End If
      End If

      Return lstContentNavigationNodes

    End Function

#End Region


  End Class

End Namespace
