' Administrator-only panel that chooses the portal's storage provider and hosts that provider's
' own settings control. Init takes the provider name from the saved portal settings or from a
' matching Provider query value. It then loads the settings control from a folder named after that
' provider. Changing the dropdown redirects back with the new name, so the next Init loads the
' matching control. The first load binds the dropdown and fills the provider control, and Update
' saves the provider control first, then the chosen name, and clears this portal's cached provider
' entry.
Imports System.Web.UI.WebControls
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Framework.Reflection
Imports DotNetNuke.Common
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Common

Namespace Admin

    Partial Public Class StorageSettings
        Inherits AdminPanel

#Region " Private Members "

        ''' <summary>
        ''' This default is replaced in Page_Init by the saved provider name.
        ''' </summary>
        Private _providerName As String = "FileStorageProvider"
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
            _providerName = _settings.StorageProvider

            _providers = ProvidersController.GetProviders(ProvidersController.ProviderType.StorageProvider)

            ' A Provider query value is used only if it matches a registered key, ignoring case.
            ' Unknown names fall back to the saved provider. The key's casing is kept.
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
                ' The control is added during Init so it takes part in view state and postback
                ' handling. If the path fails to load, the error is swallowed, no provider
                ' settings are shown, and Update saves only the provider name.
                _settingsCtl = DirectCast(LoadControl("~/DesktopModules/Welnovel/DMX/Providers/StorageProviders/" & _providerName & "/Settings.ascx"), ModuleSettingsBase)
                With _settingsCtl
                    .ModuleConfiguration = ModuleConfiguration
                    .ModuleContext.Configuration = ModuleConfiguration
                    plhSettings.Controls.Add(_settingsCtl)
                End With
            Catch exc As Exception
            End Try

        End Sub

        Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
            If Not IsPostBack Then

                ddStorageProvider.DataSource = _providers.Values
                ddStorageProvider.DataBind()
                For Each li As ListItem In ddStorageProvider.Items
                    ' The names are compared without case because the saved name may differ in
                    ' casing from the list values.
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

        Private Sub ddStorageProvider_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddStorageProvider.SelectedIndexChanged
            ' Nothing is saved here, because the redirect only reloads the panel with the new
            ' provider's settings control.
            Response.Redirect(EditUrl("Provider", ddStorageProvider.SelectedValue, "StorageSettings"))
        End Sub

        Private Sub cmdUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdate.Click
            If (_settingsCtl IsNot Nothing) Then
                _settingsCtl.UpdateSettings()
                ' Settings are read again after the provider control's update, so the save below
                ' starts from the current stored settings rather than the copy taken at Init.
                _settings = Settings.PortalSettings.GetPortalSettings(PortalId)
            End If

            _settings.StorageProvider = _providerName
            _settings.UpdateSettings()
            ' Removing the per-portal cache entry keeps a provider value cached before the change
            ' from being used again.
            DataCache.RemoveCache("dmxstorageprovider" & PortalId.ToString())
            Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(TabId), False)
        End Sub

#End Region

    End Class

End Namespace
