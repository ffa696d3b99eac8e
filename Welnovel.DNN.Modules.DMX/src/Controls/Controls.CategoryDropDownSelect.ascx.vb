' A category picker that shows a tree of categories below RootId inside a dropdown
' (cbSelectCategory hosting tvCategories), and keeps the chosen node id in txtCategoryId as "cat"
' plus the number. DataBind calls initTreeView, which adds one root node and then has
' AddContentsToTreeNode recurse through the subcategories returned by the data provider. DataBind
' then selects and reveals the node for SelectedCategoryId. That property re-reads the text box on
' each get, so a numeric value there overrides whatever was set in code. Page_Load registers the
' client script and module CSS, and PreRender applies Width to both the dropdown and the tree.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Common

Namespace Controls

Public Class CategoryDropDownSelect
    Inherits UI.ModuleBase

#Region "Private Members"
    ''' <summary>
    ''' Zero means the top level; the root node then shows a localized "Categories" label instead of
    ''' a looked-up category name.
    ''' </summary>
    Private _rootId As Integer = 0
    ''' <summary>
    ''' -1 means nothing selected, so DataBind skips pre-selection.
    ''' </summary>
    Private _selectedCategoryId As Integer = -1
    Private _width As Integer = 300
#End Region

#Region "Public Properties"
    Public Property RootId() As Integer
        Get
            Return _rootId
        End Get
        Set(ByVal value As Integer)
            _rootId = value
        End Set
    End Property
    Public Property SelectedCategoryId() As Integer
        Get
            ' For example, "cat12" becomes "12", which is parsed and stored as 12. When the text
            ' is empty or not numeric, the last stored value is returned unchanged.
            Dim TargetId As String = txtCategoryId.Text.Replace("cat", "")
            If IsNumeric(TargetId) Then
                _selectedCategoryId = Integer.Parse(TargetId)
            End If

            Return _selectedCategoryId

        End Get
        Set(ByVal value As Integer)
            _selectedCategoryId = value
        End Set
    End Property
    Public Property Width() As Integer
        Get
            Return _width
        End Get
        Set(ByVal value As Integer)
            _width = value
        End Set
    End Property
#End Region


#Region "Event Handlers"
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Add client script
        If Settings.HostSettings.CrmEnableCompositeFiles Then
            ' With composite files enabled the script URL is plain. Otherwise the DMX version is
            ' appended as a query string, so a new version forces a fresh download. Both branches
            ' use the same registration key.
            Me.Page.ClientScript.RegisterClientScriptInclude("dmx_dropdownselect", ResolveUrl("~/DesktopModules/Welnovel/DMX/js/dropDownSelect.js"))

        Else
            Me.Page.ClientScript.RegisterClientScriptInclude("dmx_dropdownselect", ResolveUrl("~/DesktopModules/Welnovel/DMX/js/dropDownSelect.js" + "?_=" + Me.Settings.Configuration.DmxVersion))

        End If
        UI.Utilities.AddModuleCss(Page)
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        cbSelectCategory.Width = Unit.Pixel(Width)
        cbSelectCategory.DropDownWidth = Width
        ' The tree is 16 pixels wider than the dropdown; for example, Width 300 gives a 300-pixel
        ' dropdown and a 316-pixel tree.
        tvCategories.Width = Unit.Pixel(Width + 16)
    End Sub
#End Region

    Overrides Sub DataBind()

        ' Ensures tvCategories exists before the tree is cleared and rebuilt.
        EnsureChildControls()

        initTreeView()

        If SelectedCategoryId > -1 Then
            'Pre-select the selected category in the dropdownlist
            Dim CategoryNode As ComponentArt.Web.UI.TreeViewNode = tvCategories.FindNodeById("cat" + SelectedCategoryId.ToString)
            If CategoryNode IsNot Nothing Then
                tvCategories.SelectedNode = CategoryNode
                If CategoryNode.ParentNode IsNot Nothing Then
                    'Expand parent node. This doesn't work on the root node
                    CategoryNode.ParentNode.Expanded = True
                End If

                ' Writes the id back in the "cat" form that the SelectedCategoryId getter strips
                ' and parses.
                Me.txtCategoryId.Text = "cat" + SelectedCategoryId.ToString
            End If

        End If
    End Sub

    Private Sub initTreeView()
        Dim RootNode As ComponentArt.Web.UI.TreeViewNode
        Dim CategoryId As String = "cat"

        If SelectedCategoryId < 0 Then
            'Add selected category if this is the first time this control is rendered
            CategoryId += RootId.ToString
        Else
            CategoryId += SelectedCategoryId.ToString
        End If

        'Clear treeview
        tvCategories.Nodes.Clear()

        RootNode = New ComponentArt.Web.UI.TreeViewNode
        With RootNode
            ' A non-zero root takes its label from the category record, read in the current thread
            ' culture.
            If RootId = 0 Then
                .Text = Localization.GetString("Categories", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
            Else
                Dim RootCategory As Entities.Categories.CategoryInfo = Entities.Categories.CategoriesController.GetCategory(RootId, PortalId, Threading.Thread.CurrentThread.CurrentCulture.Name)
                .Text = RootCategory.CategoryName
            End If
            .Value = "canselect"
            .ImageUrl = "spacer.gif"
            .RowCssClass = "TreeNode dmxicon-16-categories-png"
            .Expanded = True
            ' The "cat" id is matched by FindNodeById and is also passed as ParentId below, where
            ' the prefix is stripped again.
            .ID = "cat" + RootId.ToString
        End With

        tvCategories.Nodes.Add(RootNode)

        'Populate nodes
        AddContentsToTreeNode(PortalSettings, TabId, ModuleId, User, User.IsDocAdmin, RootNode.ID, Nothing, RootNode)

    End Sub

    ''' <summary>
    ''' Builds one level per call: each subcategory row becomes a node under parentNode, or directly
    ''' under parentTree when parentNode is Nothing, and the call then recurses with that row's
    ''' plain numeric id.
    ''' </summary>
    Public Shared Sub AddContentsToTreeNode(ByRef Portal As DotNetNuke.Entities.Portals.PortalSettings, ByVal TabId As Integer, ByVal ModuleId As Integer, ByVal User As Security.DMXUser, ByVal UserIsAdmin As Boolean, ByVal ParentId As String, ByRef parentTree As ComponentArt.Web.UI.TreeView, ByRef parentNode As ComponentArt.Web.UI.TreeViewNode)

        Dim TreeNode As ComponentArt.Web.UI.TreeViewNode

        ' Any exception, such as an unparseable ParentId or a data error, is caught and ignored,
        ' leaving the nodes added so far in place.
        Try

            Dim CatParentId As Integer = 0
            If IsNumeric(ParentId) Then
                CatParentId = Integer.Parse(ParentId)
            Else
                ' Handles the prefixed form: Mid from position 4 turns "cat12" into "12".
                CatParentId = Integer.Parse(Mid(ParentId, 4))
            End If

            Using dr As IDataReader = Data.DataProvider.Instance().GetSubCategories(Portal.PortalId, CatParentId, Threading.Thread.CurrentThread.CurrentCulture.Name)
                ' A null reader adds no children at this level.
                If dr Is Nothing Then Return
                While dr.Read()
                    'Make this node
                    Dim CategoryId As Integer = CType(dr("CategoryId"), Integer)
                    TreeNode = New ComponentArt.Web.UI.TreeViewNode
                    With TreeNode
                        .Text = Common.Globals.GetAString(dr("CategoryName"))
                        .ImageUrl = "spacer.gif"
                        .RowCssClass = "TreeNode dmxicon-16-category-png"
                        .ID = "cat" + CategoryId.ToString
                        .Value = "canselect"
                    End With
                    If parentNode Is Nothing Then
                        parentTree.Nodes.Add(TreeNode)
                    Else
                        parentNode.Nodes.Add(TreeNode)
                    End If


                    'Here starts the recursive part
                    AddContentsToTreeNode(Portal, TabId, ModuleId, User, UserIsAdmin, CStr(dr("CategoryId")), parentTree, TreeNode)
                End While

            End Using

        Catch ex As Exception
        End Try

    End Sub
End Class

End Namespace
