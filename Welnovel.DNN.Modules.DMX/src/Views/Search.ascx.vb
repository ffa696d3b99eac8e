' Offers an advanced search form with four rows and a quick search box, turns their input into
' SearchTerm lists and runs SearchController.Search under the shared SearchController.SearchId.
' After a search it either redirects to another tab or rebinds the results grid. Page_Init sets
' paging, decides which panels show and builds BaseUrl, which FormatFolder later uses to link each
' result. Page_Load reads the query string, fills the field dropdowns on first load and runs a
' quick search when a query arrives in the URL. GetRowCount only returns the _nrRecords that
' GetSearchResults filled, so it means something only after that call on the same object.
#Region " Namespaces "

Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities

Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities
Imports Welnovel.DNN.Modules.DMX.Entities.Attributes
Imports Welnovel.DNN.Modules.DMX.Entities.Categories
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Services.Localization
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports Welnovel.DNN.Modules.DMX.UI

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

#End Region

Namespace Views

    Public Class Search
        Inherits ModuleBaseViewUI

#Region " Controls "

        Protected WithEvents pnlAdvancedSearch As Panel
        Protected WithEvents dd1Field As DropDownList
        Protected WithEvents dd1Selection As DropDownList
        Protected WithEvents txt1Search As TextBox
        Protected WithEvents chk1Exact As CheckBox
        Protected WithEvents dd2Field As DropDownList
        Protected WithEvents dd2Selection As DropDownList
        Protected WithEvents txt2Search As TextBox
        Protected WithEvents chk2Exact As CheckBox
        Protected WithEvents dd3Field As DropDownList
        Protected WithEvents dd3Selection As DropDownList
        Protected WithEvents txt3Search As TextBox
        Protected WithEvents chk3Exact As CheckBox
        Protected WithEvents dd4Field As DropDownList
        Protected WithEvents dd4Selection As DropDownList
        Protected WithEvents txt4Search As TextBox
        Protected WithEvents chk4Exact As CheckBox
        Protected WithEvents ddCombination As DropDownList
        Protected WithEvents chkAllVersions As CheckBox
        Protected WithEvents cmdSearch As LinkButton
        Protected WithEvents pnlQuickSearch As Panel
        Protected WithEvents txtQuickSearch As TextBox
        Protected WithEvents cmdQuickSearch As LinkButton
        Protected WithEvents divSearchResultsCategoryTree As HtmlGenericControl
        Protected WithEvents gvResults As GridView
        Protected WithEvents odsResults As ObjectDataSource
        Protected WithEvents hidModuleId As HiddenField

#End Region

#Region " Private Members "

        ''' <summary>
        ''' Query text taken from the request; while it stays empty, Page_Load runs no search from
        ''' the URL.
        ''' </summary>
        Private _searchQuery As String = ""
        ''' <summary>
        ''' Total record count; GetSearchResults passes it to the provider call, and that is the
        ''' only place it can change before GetRowCount reads it.
        ''' </summary>
        Private _nrRecords As Integer = 0

#End Region

#Region " Properties "

        Private _SettingsControl As String = "Welnovel/DMX/Views/Settings/SearchSettings.ascx"
        Public Overrides Property SettingsControl() As String
            Get
                Return _SettingsControl
            End Get
            Set(ByVal Value As String)
                _SettingsControl = Value
            End Set
        End Property

        ''' <summary>
        ''' -1 means no category was chosen; GetSearchResults swaps it for the module's
        ''' CategoryRootId.
        ''' </summary>
        Public Property SelectedCategoryId() As Integer = -1

#End Region

#Region " Event Handlers "

        ''' <summary>
        ''' Empty until Page_Init runs; it then ends in "EntryId=", so appending an entry id yields
        ''' a link to that entry.
        ''' </summary>
        Public BaseUrl As String = ""

        Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init

            ' Puts the module id in a hidden field so it travels with the posted form.
            hidModuleId.Value = ModuleId.ToString

            ' search results
            If Me.Settings.ModuleSettings.PageSize > 0 Then
                gvResults.AllowPaging = True
                gvResults.PageSize = Me.Settings.ModuleSettings.PageSize
            Else
                gvResults.AllowPaging = False
            End If
            ' Mode 0 shows only results, 1 the advanced form and 2 the quick box; any other value
            ' leaves both panels as the markup declares them.
            Select Case Me.Settings.ModuleSettings.SearchResultsScreenMode
                Case 0
                    pnlAdvancedSearch.Visible = False
                    pnlQuickSearch.Visible = False
                Case 1
                    pnlAdvancedSearch.Visible = True
                    pnlQuickSearch.Visible = False
                Case 2
                    pnlAdvancedSearch.Visible = False
                    pnlQuickSearch.Visible = True
            End Select
            divSearchResultsCategoryTree.Visible = Me.Settings.ModuleSettings.ShowSearchResultsCategoryTree

            ' -1 means no redirect tab is set, so links fall back to the portal's default DMX tab.
            If Me.Settings.ModuleSettings.SearchResultsRedirectTabId > -1 Then
                BaseUrl = NavigateURL(Me.Settings.ModuleSettings.SearchResultsRedirectTabId)
            Else
                BaseUrl = NavigateURL(Me.Settings.PortalSettings.DefaultDMXTabId)
            End If
            ' A relative URL is made absolute from the request host, with ":port" added unless the
            ' port is 80, and AddHTTP then adds the scheme.
            If Not BaseUrl.ToLower.StartsWith("http") Then
                BaseUrl = AddHTTP(Me.Request.Url.Host & _
                                    CType(IIf(Me.Request.Url.Port = 80, "", ":" + Me.Request.Url.Port.ToString), String) & _
                                    BaseUrl)
            End If
            ' Picks the separator: a URL that already has a query string after its first character
            ' gets "&EntryId=", any other URL gets "?EntryId=".
            BaseUrl &= CType(IIf(BaseUrl.IndexOf("?") > 0, "&", "?"), String) & "EntryId="

        End Sub

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

            ' xml searchquery overrides search command
            Request.Params.ReadValue("Search", _searchQuery)
            Request.Params.ReadValue("xsq", _searchQuery)
            ' The category from the query string also drives the selected node in GetCategoryTree.
            Request.Params.ReadValue("cat", Me.SelectedCategoryId)

            If Not Me.IsPostBack Then
                If Me.Settings.ModuleSettings.SearchResultsAutoReset Then
                    ' Clears stored results for this search id so a fresh visit does not show
                    ' earlier results.
                    DataProvider.Instance().ClearOldSearchResults(SearchController.SearchId)
                End If
                ' The same term list fills all four field dropdowns, and only on the first load,
                ' so the user's choices survive postbacks.
                Dim terms As ListItemCollection = SearchController.SearchTerms(Me.PortalId, Me.Locale)

                dd1Field.Items.Clear()
                dd1Field.DataSource = terms
                dd1Field.DataBind()

                dd2Field.Items.Clear()
                dd2Field.DataSource = terms
                dd2Field.DataBind()

                dd3Field.Items.Clear()
                dd3Field.DataSource = terms
                dd3Field.DataBind()

                dd4Field.Items.Clear()
                dd4Field.DataSource = terms
                dd4Field.DataBind()

                gvResults.Visible = Me.Settings.ModuleSettings.ShowSearchResults
            End If

            ' A query from the URL runs only on the first load; on postback the buttons drive the
            ' search instead.
            If _searchQuery.Length > 0 AndAlso Not Page.IsPostBack Then
                Quicksearch(_searchQuery)
                If Settings.ModuleSettings.ShowSearchResults Then gvResults.DataBind()
            End If

            Localization.LocalizeControl(gvResults, LocalResourceFile)

        End Sub

        Private Sub cmdSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSearch.Click

            ' search results
            Dim terms As New List(Of SearchTerm)
            ' The four-argument overload skips rows whose text is empty, so only filled rows
            ' become terms.
            AddSearchTerm(terms, txt1Search.Text.Trim, dd1Field.SelectedValue, dd1Selection.SelectedValue)
            AddSearchTerm(terms, txt2Search.Text.Trim, dd2Field.SelectedValue, dd2Selection.SelectedValue)
            AddSearchTerm(terms, txt3Search.Text.Trim, dd3Field.SelectedValue, dd3Selection.SelectedValue)
            AddSearchTerm(terms, txt4Search.Text.Trim, dd4Field.SelectedValue, dd4Selection.SelectedValue)
            Dim combination As Boolean = True
            ' Any selection other than "AND" gives an OR combination.
            If Not ddCombination.SelectedValue = "AND" Then combination = False
            ' When "all versions" is unchecked this passes True, and doc admins pass False for the
            ' next flag; the final False differs from the True that Quicksearch passes.
            SearchController.Search(Me.PortalId, Me.Locale, _
                                    SearchController.SearchId, _
                                    terms, combination, Settings.ModuleSettings.RootId, Not chkAllVersions.Checked, Not Me.User.IsDocAdmin, False)

            If Me.Settings.ModuleSettings.SearchResultsImmediateRedirectTabId > -1 Then
                ' Passing False does not end the response, so the page lifecycle continues; the
                ' grid is not bound because the browser is being sent elsewhere.
                Response.Redirect(NavigateURL(Me.Settings.ModuleSettings.SearchResultsImmediateRedirectTabId, "", "node=searchresults"), False)
            Else
                If Me.Settings.ModuleSettings.ShowSearchResults Then gvResults.DataBind()
            End If

        End Sub

        Private Sub cmdQuickSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdQuickSearch.Click

            ' Input made only of blanks starts no search.
            If Not txtQuickSearch.Text.Trim = "" Then
                Quicksearch(txtQuickSearch.Text.Trim)

                If Me.Settings.ModuleSettings.SearchResultsImmediateRedirectTabId > -1 Then
                    Response.Redirect(NavigateURL(Me.Settings.ModuleSettings.SearchResultsImmediateRedirectTabId, "", "node=searchresults"), False)
                Else
                    If Me.Settings.ModuleSettings.ShowSearchResults Then gvResults.DataBind()
                End If
            End If

        End Sub

        Public Function GetSearchResults(ByVal ModuleId As Integer, _
                                         ByVal sort As String, ByVal startRow As Integer, ByVal pageSize As Integer) As DataTable

            ' Reads cat through HttpContext.Current rather than the page's Request property.
            HttpContext.Current.Request.Params.ReadValue("cat", Me.SelectedCategoryId)

            Dim moduleSettings As ModuleSettings
            moduleSettings = New ModuleSettings(ModuleId)
            ' With no category given, results are limited to the root category of the module whose
            ' id is passed in.
            If Me.SelectedCategoryId = -1 Then
                Me.SelectedCategoryId = moduleSettings.CategoryRootId
            End If
            ' The default order is most hits first, then rank, then title.
            If sort = "" Then sort = "sr.Hits DESC, sr.Rank DESC, e.Title"
            ' The provider's reader is turned into a DataTable, and _nrRecords goes along for the
            ' total count.
            Return ConvertDataReaderToDataTable(DataProvider.Instance().GetSearchResults(Me.PortalId, Me.User, DefaultPermissionTypes.VIEW, _
                                        SearchController.SearchId, Me.Locale, Me.SelectedCategoryId, sort, startRow, pageSize, _nrRecords))
        End Function

        ''' <summary>
        ''' The ModuleId argument is ignored; the value comes from the last GetSearchResults call.
        ''' </summary>
        Public Function GetRowCount(ByVal ModuleId As Integer) As Integer
            Return _nrRecords
        End Function

#End Region

#Region " Private Methods "

        Private Sub Quicksearch(ByVal searchText As String)

            Dim terms As New List(Of SearchTerm)
            ' Splits on single spaces, so "annual report" gives two words and two spaces in a row
            ' give an empty word that still becomes a term. With title-only search each word adds
            ' one term; otherwise it adds six terms plus one for each public attribute.
            For Each searchItem As String In searchText.Split(CChar(" "))
                AddSearchTerm(terms, "title", searchItem)
                If Not Me.Settings.PortalSettings.QuickSearchTitleOnly Then
                    AddSearchTerm(terms, "contents", searchItem)
                    AddSearchTerm(terms, "author", searchItem)
                    AddSearchTerm(terms, "keywords", searchItem)
                    AddSearchTerm(terms, "remarks", searchItem)
                    AddSearchTerm(terms, "originalname", searchItem)
                    ' The attribute list is queried again for every word, inside the loop.
                    Using dr As IDataReader = DataProvider.Instance.GetAttributesByPortal(Me.PortalId, Me.Locale)
                        Do While dr.Read
                            ' A row that throws while being read is skipped, and the loop goes on
                            ' to the next attribute.
                            Try
                                If Not CType(dr("IsPrivate"), Boolean) Then
                                    Dim id As Integer = CType(dr("AttributeId"), Integer)
                                    ' Attribute keys are lowercased to match the lowercase
                                    ' built-in field names above.
                                    Dim key As String = AttributesController.GetAttributeKey(dr).ToLower
                                    AddSearchTerm(terms, key, searchItem)
                                End If
                            Catch ex As Exception

                            End Try
                        Loop
                    End Using
                End If
            Next
            ' Quick search always ORs its terms, so a match on any word in any field counts.
            SearchController.Search(Me.PortalId, Me.Locale, SearchController.SearchId, terms, False, Me.Settings.ModuleSettings.RootId, True, Not Me.User.IsDocAdmin, True)

        End Sub

        ''' <summary>
        ''' Quick-search overload: it always uses Any inclusion and adds the term even when the
        ''' value is empty.
        ''' </summary>
        Private Sub AddSearchTerm(ByRef terms As List(Of SearchTerm), ByVal field As String, ByVal value As String)
            Dim term As New SearchTerm
            With term
                .Field = field
                .SearchString = value
                .Inclusion = IncludeType.Any
            End With
            terms.Add(term)
        End Sub
        ''' <summary>
        ''' Advanced overload; note that the text comes before the field here, the reverse of the
        ''' other overload. A selection not listed below leaves Inclusion at SearchTerm's default.
        ''' </summary>
        Private Sub AddSearchTerm(ByRef terms As List(Of SearchTerm), ByVal searchString As String, ByVal field As String, ByVal selection As String)
            Dim term As SearchTerm
            If searchString <> "" Then
                term = New SearchTerm
                term.Field = field
                term.SearchString = searchString
                Select Case selection
                    Case "All"
                        term.Inclusion = IncludeType.All
                    Case "Any"
                        term.Inclusion = IncludeType.Any
                    Case "Exact"
                        term.Inclusion = IncludeType.Exact
                    Case "Without"
                        term.Inclusion = IncludeType.Without
                    Case "Phrase"
                        term.Inclusion = IncludeType.Phrase
                End Select
                terms.Add(term)
            End If
        End Sub

#End Region

#Region " Public Methods "

        Public Function FormatDate(ByVal pubDate As Date) As String
            ' Uses the default format of the current culture.
            Return pubDate.ToString
        End Function

        Public Function FormatFolder(ByVal entryId As Integer, ByVal folderTitle As String) As String
            ' A result with no folder title is labelled with the shared "DocumentExchange"
            ' resource string.
            If Common.GetAString(folderTitle) = "" Then
                folderTitle = DotNetNuke.Services.Localization.Localization.GetString("DocumentExchange", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
            End If
            ' The FolderWrap resource gets the title as {0} and BaseUrl plus the entry id as {1}.
            Return String.Format(DotNetNuke.Services.Localization.Localization.GetString("FolderWrap", LocalResourceFile), _
                                    folderTitle, _
                                    BaseUrl & entryId.ToString)
        End Function
        Public Function FormatRelevance(ByVal relevance As Object) As String
            Dim r As String
            ' DBNull, Nothing, zero and negative values all give an empty string.
            If relevance Is System.DBNull.Value Then
                r = ""
            ElseIf relevance Is Nothing Then
                r = ""
            ElseIf CType(relevance, Integer) > 0 Then
                ' A positive value is scaled, so relevance 2 is shown as 2000 after the localized
                ' label.
                r = "&nbsp;-&nbsp;" & DotNetNuke.Services.Localization.Localization.GetString("Relevance", LocalResourceFile) & CType(relevance, Integer) * 1000 ' 1000 for nicer display 
            Else
                r = ""
            End If
            Return r
        End Function

        Public Function GetCategoryTree() As String
            Dim info As New Dictionary(Of String, String)
            ' Builds a link back to this tab that ends in "cat=", so picking a node reloads the
            ' page with that category, which Page_Load and GetSearchResults then read.
            Dim url As String = NavigateURL(Me.TabId)
            If url.Contains("?") Then
                url &= "&cat="
            Else
                url &= "?cat="
            End If
            info.Add("Url", url)
            ' The current category is passed so the tree can mark it as selected.
            info.Add("Selected", Me.SelectedCategoryId.ToString)
            Return CategoriesController.GetCategoryTree(Me.PortalId, Me.Settings.ModuleSettings.CategoryRootId, Me.Locale, _
                                                        CategoriesController.CategoryTreeTransformationType.Standard, info)
        End Function

#End Region

    End Class

End Namespace
