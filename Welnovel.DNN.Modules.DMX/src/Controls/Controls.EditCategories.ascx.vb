Imports System.Web.UI.WebControls
Imports ComponentArt.Web.UI
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization

Namespace Controls

Partial Public Class EditCategories
    Inherits UI.EntrySettingsBase

#Region "Private Members"
    ''' <summary>
    ''' Holds one row per category with a Selected flag of 0 or 1. It survives postbacks through
    ''' SaveViewState and LoadViewState, and Rows.Find needs the CategoryId primary key.
    ''' </summary>
    Private _selection As DataTable = Nothing
    Private _rootId As Integer? = Nothing
#End Region

    ''' <summary>The category whose children head the tree; the module's CategoryRootId unless set.</summary>
    Public Property RootId() As Integer
        Get
            Return If(_rootId, Settings.ModuleSettings.CategoryRootId)
        End Get
        Set(ByVal value As Integer)
            _rootId = value
        End Set
    End Property

#Region "Event Handlers"
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LocalResourceFile = Me.TemplateSourceDirectory & "/" & Localization.LocalResourceDirectory & "/" & "EditCategories"

        Try
            If IsPostBack = False Then
            End If
        Catch exc As Exception 'Module failed to load
            Exceptions.ProcessModuleLoadException(Me, exc)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' The tree is rebuilt from the database on every request rather than from view state.
    ''' Top-level nodes are the children of RootId.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        Dim Categories As DataTable = DotNetNuke.Common.Globals.ConvertDataReaderToDataTable( _
        Data.DataProvider.Instance.GetCategoriesByPortal(PortalId, Threading.Thread.CurrentThread.CurrentCulture.Name))

        Categories.PrimaryKey = New DataColumn() {Categories.Columns("CategoryId")}

        ' Top-level nodes sort by ViewOrder and then by name, while subtrees in PopulateSubTree
        ' sort by ViewOrder only.
        ' A root below 1 (the module settings store "no root category" as -1) is the top level, ParentId 0.
        Dim categoryView As New DataView(Categories, "ParentId = " + Math.Max(RootId, 0).ToString, "ViewOrder, CategoryName", DataViewRowState.CurrentRows)

        For Each row As DataRowView In categoryView
            Dim rootnode As ComponentArt.Web.UI.TreeViewNode
            rootnode = CreateNode(CType(row("CategoryId"), Integer), row("CategoryName").ToString, "", "DMXRootTreeNode")
            ' "Cat" + id must match the "checker_p_Cat" request key read in UpdateNodeRecursive.
            rootnode.ID = "Cat" + CType(row("CategoryId"), String).Trim()
            ctlCategories.Nodes.Add(rootnode)
            PopulateSubTree(Categories, CType(row("CategoryId"), Integer), rootnode)
        Next
    End Sub

    ''' <summary>
    ''' Reloads the entry's selection from the database and replaces any selection restored from
    ''' view state.
    ''' </summary>
    Public Overrides Sub DataBind()
        'Make sure the control hierarchy is built
        EnsureChildControls()

        'Set up selection table stored in viewstate for storing and loading selections
        _selection = DotNetNuke.Common.Globals.ConvertDataReaderToDataTable( _
        Data.DataProvider.Instance.GetCategories(PortalId, CurrentEntry.EntryId, Threading.Thread.CurrentThread.CurrentCulture.Name))

        'Add primary key to _selection
        _selection.PrimaryKey = New DataColumn() {_selection.Columns("CategoryId")}
    End Sub
    ''' <summary>
    ''' Before this runs, _selection must already be set by DataBind or by LoadViewState.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        For Each Node As ComponentArt.Web.UI.TreeViewNode In ctlCategories.Nodes
            DataBindRecursive(Node)
        Next

    End Sub


    ''' <summary>
    ''' Posted checkboxes are copied into _selection first, so only rows with Selected = 1 become
    ''' the entry's categories.
    ''' </summary>
    Public Overrides Sub WriteToCurrentEntry(ByRef EntryToUpdate As Entities.Entries.EntryInfo)
        EnsureChildControls()
        UpdateTable()

        'Add all selected categories to the list
        Dim selectedCategories As New Collections.Generic.List(Of Entities.Categories.CategoryInfo)
        Dim selectedView As New DataView(_selection)
        selectedView.RowFilter = "Selected = 1"

        For Each row As DataRowView In selectedView
            Dim CategoryId As Integer = CType(row("CategoryId"), Integer)
            selectedCategories.Add(Entities.Categories.CategoriesController.GetCategory(CategoryId, PortalId, Threading.Thread.CurrentThread.CurrentCulture.Name))
        Next

        'Store selected categories in entry
        EntryToUpdate.Categories(PortalSettings.DefaultLanguage) = selectedCategories
    End Sub
    Public Overrides Sub LoadSettings()
    End Sub

    Private Sub PopulateSubTree(ByRef categoryList As DataTable, ByVal ParentId As Integer, ByVal node As TreeViewNode)
        Dim catView As New DataView(categoryList, "ParentId = " + ParentId.ToString, "ViewOrder", DataViewRowState.CurrentRows)

        For Each row As DataRowView In catView
            ' Create Node based on our topic
            Dim newNode As TreeViewNode
            newNode = CreateNode(CType(row("CategoryId"), Integer), row("CategoryName").ToString, "", "DMXTreeNode")
            newNode.ID = "Cat" + CType(row("CategoryId"), String).Trim()

            ' Add the newly created treenode to our parent node
            node.Nodes.Add(newNode)

            ' Get our possible sub-categories
            PopulateSubTree(categoryList, CType(row("CategoryId"), Integer), newNode)
            ' Set after the children are added, so every node that has children ends up expanded.
            newNode.Expanded = True
        Next

    End Sub

    Private Function CreateNode(ByVal Id As Integer, ByVal Text As String, ByVal IconUrl As String, ByVal CssClass As String) As ComponentArt.Web.UI.TreeViewNode
        ' Value holds the category id as text, which UpdateNodeRecursive and DataBindRecursive
        ' parse back to look up _selection.
        Return New TreeViewNode With {.Value = Id.ToString, .Text = Text, .ImageUrl = IconUrl, .CssClass = CssClass, .ShowCheckBox = True}
    End Function

    Private Sub UpdateTable()
        For Each CategoryNode As ComponentArt.Web.UI.TreeViewNode In ctlCategories.Nodes
            UpdateNodeRecursive(CategoryNode)
        Next
    End Sub

    Private Sub UpdateNodeRecursive(ByVal Basenode As TreeViewNode)
        'Get corresponding row from _selection
        Dim selectionRow As DataRow = _selection.Rows.Find(CType(Basenode.Value, Integer))
        If selectionRow IsNot Nothing Then
            ' Unchecked boxes are not posted, so a missing key means deselected. Nodes with no row
            ' in _selection are left unchanged.
            If Request.Params("checker_p_Cat" & Basenode.Value) Is Nothing Then
                'Deselect this row
                selectionRow("Selected") = 0
            Else
                'Select this row
                selectionRow("Selected") = 1
            End If
        End If

        For Each SubNode As ComponentArt.Web.UI.TreeViewNode In Basenode.Nodes
            UpdateNodeRecursive(SubNode)
        Next
    End Sub

    Private Sub DataBindRecursive(ByVal Basenode As TreeViewNode)
        'Get corresponding row from _selection
        Dim selectionRow As DataRow = _selection.Rows.Find(CType(Basenode.Value, Integer))
        Dim Parent As TreeViewNode

        If selectionRow IsNot Nothing Then
            If CType(selectionRow("Selected"), Integer) = 1 Then
                Basenode.Checked = True
                'Expand all parent nodes
                Parent = Basenode.ParentNode
                ' Every ancestor is expanded so that a checked node shows when the page renders.
                While Parent IsNot Nothing
                    Parent.Expanded = True
                    Parent = Parent.ParentNode
                End While
            Else
                Basenode.Checked = False
            End If
        End If

        For Each SubNode As ComponentArt.Web.UI.TreeViewNode In Basenode.Nodes
            DataBindRecursive(SubNode)
        Next
    End Sub

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)

        If savedState IsNot Nothing Then
            ' Slot 0 holds the base state and slot 1 holds _selection. This layout must match
            ' SaveViewState.
            Dim myState() As Object = CType(savedState, Object())

            ' Restore base first.
            If myState(0) IsNot Nothing Then
                MyBase.LoadViewState(myState(0))
            End If

            'Load local state
            If myState(1) IsNot Nothing Then
                _selection = CType(myState(1), DataTable)
            End If
        End If
        ' The tree must exist on postback before UpdateTable reads the posted checkboxes.
        EnsureChildControls()
    End Sub

    Protected Overrides Function SaveViewState() As Object

        'Save state
        Dim allStates(1) As Object
        allStates(0) = MyBase.SaveViewState()
        allStates(1) = _selection
        Return allStates
    End Function
End Class
End Namespace
