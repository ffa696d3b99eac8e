' Lets a portal administrator choose the portal's search provider and edit that provider's own
' settings. Init reads the portal settings and the list of search providers, picks the provider
' from the Provider query value or the stored setting, and loads that provider's Settings.ascx
' into a placeholder. Load fills the drop-down and the max-results box on the first request, and
' changing the drop-down reloads the page for the new provider. Update saves the provider control
' first, then re-reads the portal settings before writing the max-results value and provider name.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports DotNetNuke.Common
Imports DotNetNuke.Entities.Modules

Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports Welnovel.DNN.Modules.DMX.Framework

Namespace Controls.Admin

    Partial Public Class SearchSettings
        Inherits AdminPanel

        ''' <summary>
        ''' This default is replaced in Page_Init by the stored provider name.
        ''' </summary>
        Private _providerName As String = "LuceneSearchProvider"
        Private _providers As Dictionary(Of String, ProviderInfo)
        Private _settings As PortalSettings
        Private _settingsCtl As ModuleSettingsBase

        Public Overrides ReadOnly Property RequiredPermission As String
            Get
                Return "ADMIN"
            End Get
        End Property

        ''' <summary>
        ''' The provider control is created in Init on every request, so it exists again on
        ''' postbacks when its posted values and events are processed.
        ''' </summary>
        Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init

            _settings = Common.Settings.PortalSettings.GetPortalSettings(PortalId)
            _providerName = _settings.SearchProvider
            _providers = ProvidersController.GetProviders(ProvidersController.ProviderType.SearchProvider)

            ' A Provider query value is used only if it passes IsFolderName, which keeps it to a
            ' single path segment inside the providers folder.
            If Request.Params("Provider") IsNot Nothing AndAlso IsFolderName(Request.Params("Provider")) Then
                _providerName = Request.Params("Provider")
            End If

            ' If the control cannot be loaded or cast to ModuleSettingsBase, the exception is
            ' swallowed and _settingsCtl stays Nothing, so Load and Update skip it.
            Try
                ' Load Settings Control.
                _settingsCtl = CType(LoadControl("~/DesktopModules/Welnovel/DMX/Providers/SearchProviders/" & _providerName & "/Settings.ascx"), ModuleSettingsBase)
                With _settingsCtl
                    .ModuleConfiguration = ModuleConfiguration
                    .ModuleContext.Configuration = ModuleConfiguration
                End With
                plhSettings.Controls.Add(_settingsCtl)
            Catch ex As Exception
                ' No valid settings control.
            End Try

        End Sub

        ''' <summary>
        ''' Rejects empty names, "." and "..", and any name with a character that is invalid in a
        ''' file name, such as a slash; for example, "Lucene" passes and "..\x" fails.
        ''' </summary>
        Private Shared Function IsFolderName(name As String) As Boolean
            Return name.Length > 0 AndAlso name <> "." AndAlso name <> ".." AndAlso name.IndexOfAny(Path.GetInvalidFileNameChars()) < 0
        End Function

        Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
            If Not IsPostBack Then
                ' Load Search Engines.
                With ddSearchProvider
                    .DataSource = _providers.Values
                    .DataBind()
                End With

                ' Load Selected Search Engine.
                For Each li As ListItem In ddSearchProvider.Items
                    ' The match ignores case, and only the first matching item is selected.
                    If li.Value.ToLower = _providerName.ToLower Then
                        li.Selected = True
                        Exit For
                    End If
                Next

                cmdCancel.NavigateUrl = NavigateURL(TabId)

                ' Load Settings Control.
                If _settingsCtl IsNot Nothing Then
                    ' Provider settings are loaded into the control only on the first request, so
                    ' the user's edits are not overwritten on postback.
                    _settingsCtl.LoadSettings()
                End If
                txtMaxSearchResults.Text = _settings.MaxSearchResults.ToString
            End If
        End Sub

        Private Sub ddSearchProvider_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddSearchProvider.SelectedIndexChanged
            ' The new provider travels as a Provider query parameter, so on the next request
            ' Page_Init loads that provider's settings control.
            Response.Redirect(EditUrl("Provider", ddSearchProvider.SelectedValue, "SearchSettings"))
        End Sub

        Private Sub cmdUpdate_Click(sender As Object, e As EventArgs) Handles cmdUpdate.Click
            If _settingsCtl IsNot Nothing Then
                _settingsCtl.UpdateSettings()
                ' Re-reads the portal settings after the provider control has saved, so the values
                ' written below start from the stored state rather than the copy read in Init.
                _settings = Common.Settings.PortalSettings.GetPortalSettings(PortalId)
            End If
            ' A blank box leaves MaxSearchResults unchanged. Text that is not a whole number, such
            ' as "abc", makes Integer.Parse throw.
            If Not txtMaxSearchResults.Text.Trim = "" Then
                _settings.MaxSearchResults = Integer.Parse(txtMaxSearchResults.Text.Trim)
            End If
            ' Saves the provider chosen in Init, which is either the validated Provider query
            ' value or the one already stored.
            _settings.SearchProvider = _providerName
            _settings.UpdateSettings()
            Response.Redirect(NavigateURL(TabId), False)
        End Sub

    End Class

End Namespace
