Imports ComponentArt.Web.UI
Imports Welnovel.DNN.Modules.DMX.Security

Namespace UI

    ''' <summary>
    ''' A source of the tree and grid of the ajax views (entries, categories, approvals, search
    ''' results). The views find the providers among the "Contents." extensions.
    ''' </summary>
    Public Interface IContentProvider
        Function GetRootNodes(ByRef Portal As DotNetNuke.Entities.Portals.PortalSettings, ByVal TabId As Integer, ByVal ModuleId As Integer, ByVal RootId As Integer, ByRef ModuleSettings As Common.Settings.ModuleSettings, ByVal User As DMXUser, ByVal UserIsAdmin As Boolean) As List(Of TreeViewNode)
        Sub AddContentsToTreeNode(ByRef Portal As DotNetNuke.Entities.Portals.PortalSettings, ByVal TabId As Integer, ByVal ModuleId As Integer, ByRef ModuleSettings As Common.Settings.ModuleSettings, ByVal User As DMXUser, ByVal UserIsAdmin As Boolean, ByVal ParentId As String, ByRef parentTree As TreeView, ByRef parentNode As TreeViewNode, ByRef selectedNodeChain As Hashtable)
        Function GetGridContents(ByRef Portal As DotNetNuke.Entities.Portals.PortalSettings, ByVal TabId As Integer, ByVal ModuleId As Integer, ByRef ModuleSettings As Common.Settings.ModuleSettings, ByVal User As DMXUser, ByVal UserIsAdmin As Boolean, ByVal NodeId As String) As Object
    End Interface

End Namespace
