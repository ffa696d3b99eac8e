' Provides the module settings control for viewing and editing the index catalog name used by the
' search provider. Page_Init creates a ProviderSettings for the current portal before LoadSettings
' copies its value into the text box. UpdateSettings copies the text back and saves it through the
' same object.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Services
Imports DotNetNuke.Services.Search
Public Class ISRemoteSqlSettings
    Inherits DotNetNuke.Entities.Modules.ModuleSettingsBase

#Region " Web Form Designer Generated Code "

    Protected WithEvents plIndexCatalog As System.Web.UI.UserControl
    Protected WithEvents txtIndexCatalog As System.Web.UI.WebControls.TextBox

    Private _settings As ProviderSettings

#End Region

    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init

        _settings = New ProviderSettings(PortalId)

        LocalResourceFile = Me.TemplateSourceDirectory + "/App_LocalResources/Settings"

    End Sub

    Public Overrides Sub LoadSettings()

        txtIndexCatalog.Text = _settings.IndexCatalog

    End Sub

    Public Overrides Sub UpdateSettings()

        _settings.IndexCatalog = txtIndexCatalog.Text
        _settings.UpdateSettings()

    End Sub


End Class
