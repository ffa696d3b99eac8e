Imports System.Web.UI.WebControls

Namespace Views

    ''' <summary>
    ''' The settings of the search view: which search forms it shows (SearchResultsScreenMode 0 none,
    ''' 1 advanced, 2 quick, any other both), the results and their paging, and the pages results
    ''' link to or are shown on (tab ids, -1 for the module's own page).
    ''' </summary>
    Public Class SearchSettings
        Inherits UI.ViewSettingsBase

        Protected WithEvents ddScreenMode As DropDownList
        Protected WithEvents chkShowResults As CheckBox
        Protected WithEvents chkShowCategoryTree As CheckBox
        Protected WithEvents chkAutoReset As CheckBox
        Protected WithEvents txtPageSize As TextBox
        Protected WithEvents txtRedirectTab As TextBox
        Protected WithEvents txtImmediateRedirectTab As TextBox

        ''' <summary>The settings screen gives this control the ID "ViewSettings": its texts are in SearchSettings.ascx.resx.</summary>
        Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
            LocalResourceFile = TemplateSourceDirectory & "/" & DotNetNuke.Services.Localization.Localization.LocalResourceDirectory & "/SearchSettings"
        End Sub

        Public Overrides Sub LoadSettings(settings As Common.Settings.ModuleSettings)
            Dim mode As String = settings.SearchResultsScreenMode.ToString
            ddScreenMode.SelectedValue = If(ddScreenMode.Items.FindByValue(mode) Is Nothing, "3", mode)
            chkShowResults.Checked = settings.ShowSearchResults
            chkShowCategoryTree.Checked = settings.ShowSearchResultsCategoryTree
            chkAutoReset.Checked = settings.SearchResultsAutoReset
            txtPageSize.Text = settings.PageSize.ToString
            txtRedirectTab.Text = settings.SearchResultsRedirectTabId.ToString
            txtImmediateRedirectTab.Text = settings.SearchResultsImmediateRedirectTabId.ToString
        End Sub

        ''' <summary>A number that does not parse leaves its setting as it was.</summary>
        Public Overrides Sub WriteSettings(ByRef settings As Common.Settings.ModuleSettings)
            settings.SearchResultsScreenMode = CInt(ddScreenMode.SelectedValue)
            settings.ShowSearchResults = chkShowResults.Checked
            settings.ShowSearchResultsCategoryTree = chkShowCategoryTree.Checked
            settings.SearchResultsAutoReset = chkAutoReset.Checked
            Dim value As Integer
            If Integer.TryParse(txtPageSize.Text.Trim, value) Then settings.PageSize = value
            If Integer.TryParse(txtRedirectTab.Text.Trim, value) Then settings.SearchResultsRedirectTabId = value
            If Integer.TryParse(txtImmediateRedirectTab.Text.Trim, value) Then settings.SearchResultsImmediateRedirectTabId = value
        End Sub

    End Class

End Namespace
