' Backs a module settings screen that stores an index catalog name and a local file path for the
' portal's search provider. Page_Init creates the shared ProviderSettings for the current portal,
' so it must run before LoadSettings, UpdateSettings or either button handler reads or saves it.
' The buttons call Common to link or drop a server by catalog name, and the stored catalog changes
' only when ServerExists confirms the outcome.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.UI.UserControls



Namespace Services.Search.IndexingServiceSearchProvider

    Public Class Settings
        Inherits ModuleSettingsBase

#Region " Public Methods "

        Private _settings As ProviderSettings

        Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
            _settings = New ProviderSettings(PortalId)
            LocalResourceFile = Me.TemplateSourceDirectory & "/" & DotNetNuke.Services.Localization.Localization.LocalResourceDirectory & "/Settings"
        End Sub


        Private Sub cmdLinkServer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdLinkServer.Click
            ' An empty box links nothing, and the text is used untrimmed here, unlike in
            ' UpdateSettings.
            If txtIndexCatalog.Text = "" Then
                Return
            End If
            Dim sRet As String = Common.LinkServer(txtIndexCatalog.Text)

            ' Success is judged by ServerExists afterward, not by the returned message, which is
            ' shown only on failure.
            If Common.ServerExists(txtIndexCatalog.Text) Then
                _settings.IndexCatalog = txtIndexCatalog.Text
                _settings.UpdateSettings()
            Else
                ' A failed link calls DropServer on the same name before reporting, and the stored
                ' catalog is left unchanged.
                Common.DropServer(txtIndexCatalog.Text)
                lblError.Text = DotNetNuke.Services.Localization.Localization.GetString("AttachFailure", LocalResourceFile) + " (Msg: " + sRet + ")"
            End If
        End Sub

        Private Sub cmdDropServer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDropServer.Click
            Dim sRet As String = Common.DropServer(txtIndexCatalog.Text)

            ' If the server still exists after the drop, the stored catalog is kept.
            If Common.ServerExists(txtIndexCatalog.Text) Then
                lblError.Text = DotNetNuke.Services.Localization.Localization.GetString("DropFailure", LocalResourceFile) + " (Msg: " + sRet + ")"
            Else
                _settings.IndexCatalog = ""
                _settings.UpdateSettings()
            End If
        End Sub

        Public Overrides Sub LoadSettings()
            txtIndexCatalog.Text = _settings.IndexCatalog
            txtLocalFilePath.Text = _settings.LocalFilePath
        End Sub

        Public Overrides Sub UpdateSettings()
            _settings.IndexCatalog = txtIndexCatalog.Text.Trim()
            _settings.LocalFilePath = txtLocalFilePath.Text.Trim()
            ' A nonempty path gains a trailing backslash, so "C:\Index" is saved as "C:\Index\",
            ' while an empty path stays empty.
            If _settings.LocalFilePath <> "" AndAlso Not _settings.LocalFilePath.EndsWith("\") Then
                _settings.LocalFilePath &= "\"
            End If
            _settings.UpdateSettings()
        End Sub

#End Region

#Region " Controls "

        Protected WithEvents plIndexCatalog As DotNetNuke.UI.UserControls.LabelControl
        Protected WithEvents txtIndexCatalog As System.Web.UI.WebControls.TextBox
        Protected WithEvents cmdDropServer As System.Web.UI.WebControls.LinkButton
        Protected WithEvents cmdLinkServer As System.Web.UI.WebControls.LinkButton
        Protected WithEvents plLocalFilePath As DotNetNuke.UI.UserControls.LabelControl
        Protected WithEvents txtLocalFilePath As System.Web.UI.WebControls.TextBox
        Protected WithEvents lblHelp As System.Web.UI.WebControls.Label
        Protected WithEvents lblError As System.Web.UI.WebControls.Label

#End Region

    End Class

End Namespace
