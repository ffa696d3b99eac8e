Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.UI

''' <summary>
''' The tree's lazy loading: a node's ContentCallbackUrl (GetTreeviewContents.aspx?NodeId=ent12&amp;TabId=…&amp;ModuleId=…)
''' answers the node's children, rendered as the tree renders its nodes. They come from the content
''' providers (the portal's Contents.* extensions) whose NodePattern matches the node, for the current user.
''' </summary>
Public Class GetTreeviewContents
    Inherits PageBase

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        Dim nodeId As String = If(Request.Params("NodeId"), "")
        Dim tabId As Integer = -1
        Dim moduleId As Integer = -1
        Integer.TryParse(Request.Params("TabId"), tabId)
        Integer.TryParse(Request.Params("ModuleId"), moduleId)
        Dim moduleSettings As Common.Settings.ModuleSettings = Common.Settings.ModuleSettings.GetModuleSettings(moduleId)
        Dim tree As New ComponentArt.Web.UI.TreeView With {.DragAndDropEnabled = True}

        If nodeId <> "" Then
            Dim extensions As DataView = ExtensionController.GetExtensions(PortalSettings.PortalId, User.UserID, True, "", "Contents.%")
            extensions.Sort = "Custom"
            For Each row As DataRowView In extensions
                If Regex.Match(nodeId, row("NodePattern").ToString).Length > 0 Then
                    Dim provider As IContentProvider = TryCast(DotNetNuke.Framework.Reflection.CreateObject(row("ControlToLoad"), row("ControlToLoad")), IContentProvider)
                    If provider IsNot Nothing Then
                        provider.AddContentsToTreeNode(PortalSettings, tabId, moduleId, moduleSettings, User, User.IsDocAdmin, nodeId, tree, Nothing, Nothing)
                    End If
                End If
            Next
        End If

        tree.RenderControl(writer)
    End Sub

End Class
