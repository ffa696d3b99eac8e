' Lists the portal's categories in a grid sorted by SortPath so an admin can rename them in one
' locale, shift one category up, down, left or right, delete the ticked ones, or return to the
' page. Page_Init fixes the locale from the "Loc" request value before any handler runs. Each
' action handler first copies the grid rows into ReadCategories, then optionally writes changed
' names through CheckCategories, and only then moves or deletes categories and rebinds the grid.
' CheckCategories depends on ReadAllCategories having run first, because it only updates ids
' already in ReadCategories.
Option Strict On
Option Explicit On

Imports Welnovel.DNN.Modules.DMX.Common.CollectionReadExtensions
Imports Welnovel.DNN.Modules.DMX.Entities.Categories
Imports Welnovel.DNN.Modules.DMX.Framework
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.UI.Utilities
Imports System.Web.UI
Imports System.Web.UI.WebControls
Namespace Admin
Partial Public Class CategoriesOld

    Inherits AdminPanel

    Public Overrides ReadOnly Property RequiredPermission As String
        Get
            Return "DOCADMIN"
        End Get
    End Property

    Private _appPath As String = Nothing
    ''' <summary>
    ''' Defaults to the thread's culture name, such as "de-DE"; Page_Init may replace it with the
    ''' request value.
    ''' </summary>
    Private Property Loc As String = System.Threading.Thread.CurrentThread.CurrentCulture.Name
    ''' <summary>
    ''' Snapshot of one grid row: the id from the hidden field, the delete checkbox and the trimmed
    ''' name text.
    ''' </summary>
    Private Structure ListCat
        Public CategoryId As Integer
        Public [Checked] As Boolean
        Public Name As String
    End Structure
    ''' <summary>
    ''' Keyed by category id and filled by ReadAllCategories; Dictionary.Add throws on a repeated
    ''' key, so each request fills it only once.
    ''' </summary>
    Private _ReadCategories As New Dictionary(Of Integer, ListCat)
    Private Property ReadCategories As Dictionary(Of Integer, ListCat)
        Get
            Return _ReadCategories
        End Get
        Set(value As Dictionary(Of Integer, ListCat))
            _ReadCategories = value
        End Set
    End Property

    ''' <summary>
    ''' True when Loc equals the portal default language; it decides whether a rename writes the
    ''' base CategoryName or a localized entry.
    ''' </summary>
    Private _IsDefaultLocale As Boolean = True
    Private Property IsDefaultLocale As Boolean
        Get
            Return _IsDefaultLocale
        End Get
        Set(value As Boolean)
            _IsDefaultLocale = value
        End Set
    End Property

    ''' <summary>
    ''' LocalResourceFile
    ''' </summary>
    Public ReadOnly Property LocalResourceFile() As String
        Get
            Return "DesktopModules/Welnovel/DMX/Admin/App_LocalResources/Categories"
        End Get
    End Property

    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        ' A "Loc" request value can replace the culture default; turning underscores into hyphens
        ' makes "en_US" into "en-US", the form compared with DefaultLanguage.
        Me.Request.Params.ReadValue("Loc", _Loc)
        _Loc = _Loc.Replace("_", "-")
        Me.IsDefaultLocale = PortalSettings.DefaultLanguage = Loc
        _appPath = Globals.ApplicationPath
        ' Keeps the trailing slash, so "/" stays "/" and "/site" becomes "/site/".
        If Not _appPath.EndsWith("/") Then _appPath &= "/"
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try

            If Page.IsPostBack = False Then
                ' The delete confirmation is attached only on the first load.
                ClientAPI.AddButtonConfirm(cmdDelete, Localization.GetString("DeleteSelected.Confirm", LocalResourceFile))

                'Load datagrid with category data.
                DataBind()
            End If
        Catch exc As Exception
            Exceptions.ProcessModuleLoadException(Me, exc)
        End Try
    End Sub

    Public Overrides Sub DataBind()
        Dim dv As New DataView(CategoriesController.GetStructuredCategoryList(PortalId, Loc), "", "SortPath", DataViewRowState.CurrentRows)
        dgCategories.DataSource = dv
        dgCategories.DataBind()
    End Sub

    ''' <summary>
    ''' CommandName carries the direction letter and CommandArgument the category id of the clicked
    ''' row.
    ''' </summary>
    Public Sub gridClicked(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)
        ' Both calls after Then belong to the single-line If, so pending name edits are read and
        ' saved only when chkUpdateNames is ticked.
        If chkUpdateNames.Checked Then ReadAllCategories() : CheckCategories()
        Dim direction As String = e.CommandName
        Dim categoryId As Integer = CInt(e.CommandArgument)
        CategoryShift(categoryId, direction)
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        ' Rows are always read here because the Checked flags are needed even when names are not
        ' saved.
        ReadAllCategories()
        If chkUpdateNames.Checked Then CheckCategories()
        For Each item In ReadCategories.Values
            ' Ids already gone from storage are skipped.
            If item.Checked AndAlso CategoriesController.GetCategory(item.CategoryId, PortalId, String.Empty) IsNot Nothing Then
                For Each subCat In CategoriesController.GetSubCategories(PortalId, item.CategoryId, String.Empty)
                    ' Each direct subcategory is moved one level out before its parent is deleted.
                    subCat.MoveLeft()
                Next
                CategoriesController.DeleteCategory(item.CategoryId)
            End If
        Next
        DataBind()
    End Sub

    Private Sub cmdReturn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdReturn.Click
        ReadAllCategories()
        ' Unlike the other handlers, Return always saves edited names.
        CheckCategories()
        CategoriesController.ResetCategories(PortalId)
        ' Passing False to Redirect ends the response without aborting the running thread.
        Response.Redirect(Globals.NavigateURL(TabId), False)
    End Sub

    Private Sub CheckCategories()
        Dim dt As DataTable = CategoriesController.GetPortalCategoryTable(PortalId, Loc)
        For Each dr As DataRow In dt.Rows
            Dim categoryId As Integer = CInt(dr("CategoryId"))
            Dim categoryName As String = CStr(dr("CategoryName"))
            ' Only rows whose stored name in this locale differs from the edited text are written;
            ' for example, a stored "Docs" against a typed "Documents".
            If ReadCategories.ContainsKey(categoryId) AndAlso categoryName <> ReadCategories(categoryId).Name Then
                ' we need to update the current value...
                Dim cat = CategoriesController.GetCategory(categoryId, PortalId, Loc)
                If Me.IsDefaultLocale Then
                    ' In the default locale the base name changes; otherwise only the entry for
                    ' Loc, such as "fr-FR", is set.
                    cat.CategoryName = ReadCategories(categoryId).Name
                Else
                    cat.CategoryNameLocalizations(Loc) = ReadCategories(categoryId).Name
                End If
                CategoriesController.UpdateCategory(cat)
            End If
        Next
    End Sub

    Private Sub ReadAllCategories()
        For Each dg As DataGridItem In dgCategories.Items
            Dim item As New ListCat
            ' Integer.Parse throws if the hidden field is empty or not numeric.
            item.CategoryId = Integer.Parse(CType(dg.FindControl("hidId"), HiddenField).Value)
            item.Checked = CType(dg.FindControl("chkChecked"), CheckBox).Checked
            item.Name = CType(dg.FindControl("txtName"), TextBox).Text.Trim
            ReadCategories.Add(item.CategoryId, item)
        Next
    End Sub

    Private Sub CategoryShift(ByVal categoryId As Integer, ByVal direction As String)
        Dim objCat As CategoryInfo = CategoriesController.GetCategory(categoryId, PortalId, String.Empty)
        ' A missing category ends the method without rebinding the grid.
        If objCat Is Nothing Then Exit Sub

        Select Case direction
            Case "U"
                objCat.MoveUp()
            Case "D"
                objCat.MoveDown()
            Case "L"
                objCat.MoveLeft()
            Case "R"
                objCat.MoveRight()
        End Select
        ' Unknown direction letters change nothing, but the grid is still rebound.
        DataBind()
    End Sub

End Class
End Namespace
