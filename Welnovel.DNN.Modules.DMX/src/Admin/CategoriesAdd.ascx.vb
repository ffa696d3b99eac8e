Imports System.Web.UI.WebControls
Imports Welnovel.DNN.Modules.DMX.Entities.Categories
Imports Welnovel.DNN.Modules.DMX.Framework

Namespace Admin

    ''' <summary>
    ''' Adds several categories at once (the category screen's bulk add): one name a line, all under
    ''' the chosen category (or at the top), after its present subcategories. Then back to the
    ''' category screen.
    ''' </summary>
    Public Class CategoriesAdd
        Inherits AdminPanel

        Protected WithEvents ddParent As DropDownList
        Protected WithEvents txtNames As TextBox
        Protected WithEvents cmdAdd As LinkButton
        Protected WithEvents cmdReturn As LinkButton

        Public Overrides ReadOnly Property RequiredPermission As String
            Get
                Return "DOCADMIN"
            End Get
        End Property

        Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
            If Not IsPostBack Then
                ' The value "0" stands for the top level. Items are added on the first request
                ' only, and postbacks keep them from view state.
                ddParent.Items.Add(New ListItem(DotNetNuke.Services.Localization.Localization.GetString("Categories", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"), "0"))
                ' Categories come sorted by SortPath and are shown by IndentedName, each valued by
                ' its CategoryId.
                Dim categories As New DataView(CategoriesController.GetStructuredCategoryList(PortalId, Locale), "", "SortPath", DataViewRowState.CurrentRows)
                For Each row As DataRowView In categories
                    ddParent.Items.Add(New ListItem(CStr(row("IndentedName")), CStr(row("CategoryId"))))
                Next
            End If
        End Sub

        Private Sub cmdAdd_Click(sender As Object, e As EventArgs) Handles cmdAdd.Click
            Dim parentId As Integer = CInt(ddParent.SelectedValue)
            ' Numbering starts after the parent's present subcategories. A parent with 3 children
            ' gives new lines view orders 3, 4 and 5.
            Dim viewOrder As Integer = CategoriesController.GetSubCategories(PortalId, parentId).Rows.Count
            ' Splitting on both CR and LF with RemoveEmptyEntries handles "\r\n" and "\n" endings
            ' and drops blank lines.
            For Each line As String In txtNames.Text.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                ' Whitespace-only lines are skipped and use up no view order.
                If line.Trim <> "" Then
                    CategoriesController.AddCategory(New CategoryInfo(-1, PortalId, line.Trim, parentId, viewOrder))
                    viewOrder += 1
                End If
            Next
            ' This runs once, after every line has been added.
            CategoriesController.ResetCategories(PortalId)
            Response.Redirect(EditUrl("Categories"), False)
        End Sub

        Private Sub cmdReturn_Click(sender As Object, e As EventArgs) Handles cmdReturn.Click
            Response.Redirect(EditUrl("Categories"), False)
        End Sub

    End Class

End Namespace
