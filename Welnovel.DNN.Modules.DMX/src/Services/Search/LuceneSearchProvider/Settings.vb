Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services.Localization
Imports Welnovel.DNN.Modules.DMX.Core8.Services.Search.LuceneSearch

Namespace Services.Search.LuceneSearchProvider

    ''' <summary>
    ''' Page_Init builds one per-portal ProviderSettings object, LoadSettings copies its
    ''' SearchDescending and MaxContentsSearchResults values into a checkbox and a text box, and
    ''' UpdateSettings copies the control values back and calls that object's UpdateSettings.
    ''' </summary>
    Public Class Settings
        Inherits ModuleSettingsBase

#Region " Public Methods "

        ''' <summary>
        ''' LoadSettings and UpdateSettings both use this instance, so Init must have run before
        ''' either one.
        ''' </summary>
        Private _settings As ProviderSettings

        Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
            ' Settings are per portal and built in Init, so they exist before LoadSettings and
            ' UpdateSettings.
            _settings = New ProviderSettings(PortalId)
            ' Localized text is looked up in the Settings resource file inside this control's
            ' local resource folder.
            LocalResourceFile = Me.TemplateSourceDirectory & "/" & DotNetNuke.Services.Localization.Localization.LocalResourceDirectory & "/Settings"
        End Sub

        Public Overrides Sub LoadSettings()
            chkSearchDescending.Checked = _settings.SearchDescending
            txtMaxContentsSearchResults.Text = _settings.MaxContentsSearchResults.ToString
        End Sub

        Public Overrides Sub UpdateSettings()
            _settings.SearchDescending = chkSearchDescending.Checked
            ' Non-numeric text leaves MaxContentsSearchResults unchanged, while SearchDescending
            ' is still saved.
            If IsNumeric(txtMaxContentsSearchResults.Text.Trim) Then
                ' The value is not range-checked, so zero or a negative number is stored as given.
                _settings.MaxContentsSearchResults = Integer.Parse(txtMaxContentsSearchResults.Text.Trim)
            End If
            _settings.UpdateSettings()
        End Sub

#End Region

#Region " Controls "

        Protected WithEvents plSearchDescending As System.Web.UI.UserControl
        Protected WithEvents chkSearchDescending As System.Web.UI.WebControls.CheckBox
        Protected WithEvents plMaxContentsSearchResults As System.Web.UI.UserControl
        Protected WithEvents txtMaxContentsSearchResults As System.Web.UI.WebControls.TextBox

#End Region

    End Class

End Namespace
