' Administrator-only panel that chooses the portal's upload provider and shows that provider's own
' settings control, if it declares one. Init takes the provider name from the saved portal
' settings, replaced by a Provider query value when it matches a registered key ignoring case. It
' then creates the provider to ask for its settings control path. The dropdown redirects back with
' the new name so that Init can load the right control, and Update saves the provider control and
' then the chosen name.
Imports System.Web.UI.WebControls
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Framework.Reflection
Imports DotNetNuke.Common
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Framework

Namespace Admin

    Partial Public Class UploadSettings
        Inherits AdminPanel

#Region " Private Members "

        Private _providerName As String = ""
        Private _providers As Dictionary(Of String, ProviderInfo)
        Private _settings As Settings.PortalSettings
        Private _settingsCtl As ModuleSettingsBase

#End Region

        Public Overrides ReadOnly Property RequiredPermission As String
            Get
                Return "ADMIN"
            End Get
        End Property

#Region " Event Handlers "

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init

            _settings = Settings.PortalSettings.GetPortalSettings(PortalId)
            _providerName = _settings.UploadProvider

            _providers = ProvidersController.GetProviders(ProvidersController.ProviderType.UploadProvider)

            Dim requestedProvider As String = Request.Params("Provider")
            If Not requestedProvider Is Nothing Then
                For Each key As String In _providers.Keys
                    If String.Equals(key, requestedProvider, StringComparison.OrdinalIgnoreCase) Then
                        _providerName = key
                        Exit For
                    End If
                Next
            End If

            Try
                ' The provider is created from its registered type only to read SettingsControl. A
                ' saved name with no registered entry throws here, and the catch leaves the panel
                ' without a settings control.
                Dim settingsControlPath As String = (DirectCast(CreateObject(_providers(_providerName).Provider, _providerName), Services.Upload.UploadProvider)).SettingsControl

                ' An empty path means the provider has no settings of its own, so only the
                ' dropdown is shown.
                If Not settingsControlPath = "" Then

                    _settingsCtl = DirectCast(LoadControl(settingsControlPath), ModuleSettingsBase)
                    With _settingsCtl
                        .ModuleConfiguration = ModuleConfiguration
                        .ModuleContext.Configuration = ModuleConfiguration
                        plhSettings.Controls.Add(_settingsCtl)
                    End With
                End If
            Catch exc As Exception
            End Try

        End Sub

        Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
            If Not IsPostBack Then

                ddUploadProvider.DataSource = _providers.Values
                ddUploadProvider.DataBind()
                For Each li As ListItem In ddUploadProvider.Items
                    ' The names are matched without case because the name may come from saved
                    ' settings.
                    If li.Value.ToLower = _providerName.ToLower Then
                        li.Selected = True
                        Exit For
                    End If
                Next

                cmdCancel.NavigateUrl = DotNetNuke.Common.Globals.NavigateURL(TabId)

                If (_settingsCtl IsNot Nothing) Then
                    ' The control is filled only on the first request, and on postbacks it keeps
                    ' its posted values.
                    _settingsCtl.LoadSettings()
                End If
            End If
        End Sub

        Private Sub ddUploadProvider_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddUploadProvider.SelectedIndexChanged
            Response.Redirect(EditUrl("Provider", ddUploadProvider.SelectedValue, "UploadSettings"))
        End Sub

        Private Sub cmdUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdate.Click
            If (_settingsCtl IsNot Nothing) Then
                _settingsCtl.UpdateSettings()
            End If

            ' The saved name includes any query override, so the provider picked in the dropdown
            ' is the one that gets stored.
            _settings.UploadProvider = _providerName
            _settings.UpdateSettings()
            Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(TabId), False)
        End Sub

#End Region

    End Class

End Namespace
