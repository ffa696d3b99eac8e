' Builds an admin page that hosts the settings control of each visible options add-on, with one
' tab and one page view per extension. Page_Init filters the extension list and loads the controls
' on every request, so they exist before view state and postback events are processed. Page_Load
' fills the controls from stored settings only on the first request. It records in view state any
' control whose load threw and empties that control's page view. The update handler saves each
' control not in that failure list, touches the configuration and redirects back.
Imports System
Imports System.Data
Imports System.Collections
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports ComponentArt.Web.UI
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Security
Imports DotNetNuke.Security.Permissions
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Modules.Settings
Imports DotNetNuke.Entities.Tabs
Imports Welnovel.DNN.Modules.DMX.UI

Namespace Admin
Partial Public Class AddonSettings
    Inherits DMX.Framework.AdminPanel

    Public Overrides ReadOnly Property RequiredPermission() As String
        Get
            Return "DOCADMIN"
        End Get
    End Property

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        Dim objExtensions As DataView = Framework.ExtensionController.GetExtensions(PortalId, UserId)
        ' Keeps only rows whose key starts with "Options." (the DataView filter uses * as its
        ' wildcard), that the user can execute, and that are not private.
        objExtensions.RowFilter = "ExtensionKey LIKE 'Options.*' AND CanExecute AND IsPrivate=0"
        ' With no matching add-on, the tab strip and update button are hidden and no page views
        ' are created, so only the message shows.
        If objExtensions.Count = 0 Then
            tsSettings.Visible = False
            cmdUpdateOptions.Visible = False
            lblNoAddons.Text = Localization.GetString("lblNoAddons", LocalResourceFile)
            Exit Sub
        End If
        For Each row As DataRowView In objExtensions
            ' Tab and control IDs both come from the key, so a key of "Options.X" gives tab
            ' "TabOptions.X" and control "SettingsOptions.X".
            Dim objTab As New ComponentArt.Web.UI.TabStripTab With {.ID = "Tab" & CType(row("ExtensionKey"), String)}
            Try
                ' If the lookup throws, the tab shows the raw extension key instead.
                objTab.Text = Localization.GetString(CType(row("ExtensionKey"), String), CType(row("ResourceFile"), String))
            Catch exc As Exception
                objTab.Text = CType(row("ExtensionKey"), String)
            End Try
            tsSettings.Tabs.Add(objTab)

            Dim controlName As String = CType(row("ControlToLoad"), String)
            Dim appPath As String = DotNetNuke.Common.Globals.ApplicationPath & "/DesktopModules/"
            ' ControlToLoad is resolved relative to DesktopModules, and the cast throws unless the
            ' loaded control derives from ModuleSettingsBase.
            Dim objSettingsBase As ModuleSettingsBase = CType(LoadControl(appPath & controlName), ModuleSettingsBase)
            With objSettingsBase
                .ID = "Settings" & CType(row("ExtensionKey"), String)
                ' Points the control at the local resource folder beside its own file, named after
                ' the control file without its extension.
                .LocalResourceFile = .TemplateSourceDirectory & "/" & Localization.LocalResourceDirectory & "/" & Path.GetFileNameWithoutExtension(controlName)
                ' Gives the add-on this module's configuration, so it reads and writes settings
                ' for the hosting module.
                .ModuleConfiguration = ModuleConfiguration
                .ModuleContext.Configuration = ModuleConfiguration
            End With
            Dim objPageView As New PageView With {.CssClass = "DMX_PageContent"}
            objPageView.Controls.Add(objSettingsBase)
            SettingsPages.PageViews.Add(objPageView)
        Next
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        UI.Utilities.AddModuleCss(Page)
        If Not IsPostBack Then
            Dim objSettingsBase As ModuleSettingsBase
            For Each objPageView As PageView In SettingsPages.PageViews
                ' Page_Init rebuilds every page view on each request, so each one still holds its
                ' settings control at this point.
                If TypeOf objPageView.Controls(0) Is ModuleSettingsBase Then
                    objSettingsBase = CType(objPageView.Controls(0), ModuleSettingsBase)
                    Try
                        objSettingsBase.LoadSettings()
                    Catch exc As Exception
                        'log exception but continue
                        DotNetNuke.Services.Exceptions.Exceptions.LogException(exc)
                        ' Wraps the ID in pipes, as in "|SettingsOptions.X|", so the later
                        ' Contains check matches whole IDs. View state carries the list across
                        ' postbacks.
                        ViewState("FailedSettings") = Convert.ToString(ViewState("FailedSettings")) & "|" & objSettingsBase.ID & "|"
                        objPageView.Controls.Clear()
                    End Try
                End If
            Next
        End If
    End Sub

    Private Sub cmdUpdateOptions_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdUpdateOptions.Click
        Dim objSettingsBase As ModuleSettingsBase
        For Each objPageView As PageView In SettingsPages.PageViews
            If TypeOf objPageView.Controls(0) Is ModuleSettingsBase Then
                objSettingsBase = CType(objPageView.Controls(0), ModuleSettingsBase)
                ' Controls whose first load failed are not saved, because their fields were never
                ' filled from stored settings.
                If Not Convert.ToString(ViewState("FailedSettings")).Contains("|" & objSettingsBase.ID & "|") Then
                    objSettingsBase.UpdateSettings()
                End If
            End If
        Next
        Common.Configuration.Touch()
        ' Passing False lets the request finish normally instead of ending it with a thread abort.
        Response.Redirect(Common.Urls.DMXUrl(), False)
    End Sub

    Private Sub cmdCancelOptions_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancelOptions.Click
        ' Leaves without calling UpdateSettings, so any edits are discarded.
        Response.Redirect(Common.Urls.DMXUrl(), False)
    End Sub
End Class
End Namespace
