Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions
Imports System.Text
Imports Welnovel.DNN.Modules.DMX.Services
Imports Welnovel.DNN.Modules.DMX.Services.Subscription
Imports Welnovel.DNN.Modules.DMX.Services.Scripts
Imports Welnovel.DNN.Modules.DMX.UI
Imports Welnovel.DNN.Modules.DMX.Common
Imports DotNetNuke.Entities.Modules.Actions
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Framework
Imports DotNetNuke.Common
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Security

Public Class Dispatch
    Inherits ModuleBase
    Implements IActionable

#Region " Controls "

    Protected WithEvents plhContent As PlaceHolder
    Protected WithEvents hlRss As HyperLink
    Protected WithEvents imgRss As Image

#End Region

#Region " Event Handlers "

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'Initialize portal settings
        If Not Settings.PortalSettings.IsInitialized Then
            Dim scripts As New Services.Scripts.Scripts
            Settings.PortalSettings.IsInitialized = scripts.RunScript("PreparePortal.resources", PortalSettings)
            Settings.PortalSettings.UpdateSettings()
            Common.Configuration.AddItemsToConfig()
        End If

        ' component base path
        Dim componentRootPath As String = DotNetNuke.Common.Globals.ApplicationPath & "/DesktopModules/"

        ' will render a control to display
        Dim strControl As String

        ' seed the random class
        Randomize()

        ' Test for invalid query string
        If Query.InvalidRequest Then
            plhContent.Controls.Add(New LiteralControl(Localization.GetString("InvalidRequest", LocalResourceFile)))
            Exit Sub
        End If

        strControl = Query.ControlToLoad
        Dim controlFromSettings As Boolean = False

        ' check if a control has been specified, if not specify the default view control...
        If Settings.ModuleSettings.OverrideControlToLoad And Settings.ModuleSettings.DefaultViewPane <> "" And Request.Params("Command") Is Nothing Then
            strControl = Settings.ModuleSettings.DefaultViewPane
            controlFromSettings = True
        End If

        Dim getASPX As Boolean = strControl.ToLower.EndsWith(".aspx")
        Dim getASCX As Boolean = strControl.ToLower.EndsWith(".ascx")
        Dim getCustomControl As Boolean = Regex.Match(strControl, "[^\s]+\, [^\s]+").Success
        Dim GetDbObject As Boolean = Regex.Match(strControl, "{\w+}").Success
        Dim getWebAPI As Boolean = Regex.Match(strControl, "[\w\d/]+/API/[\w\d/]+").Success

        If getASPX Or getWebAPI Then
            Dim url As String
            Dim qs As String

            'server side redirection

            If strControl.StartsWith("~/") Then
                url = DotNetNuke.Common.Globals.ResolveUrl(strControl)
            ElseIf strControl.ToLower.StartsWith("http://") OrElse strControl.ToLower.StartsWith("https://") Then
                url = strControl
            Else
                url = Urls.PortalUrl("DesktopModules/" & strControl)
            End If

            If Not controlFromSettings AndAlso Not IsLocalAddress(url) Then
                plhContent.Controls.Add(New LiteralControl(Localization.GetString("InvalidRequest", LocalResourceFile)))
                Exit Sub
            End If

            qs = ""

            For Each key As String In Request.QueryString.AllKeys
                Select Case key.ToLower
                    Case "tabid", "portalid"
                        'do not include these in the query string, instead use defaults

                    Case Else
                        qs &= "&" & key & "=" & Server.UrlEncode(Request.QueryString(key))

                End Select

            Next

            qs &= "&PortalId=" & PortalId.ToString
            qs &= "&TabId=" & TabId.ToString

            url &= "?" & Mid(qs, 2)

            Response.Redirect(url, False)
            Exit Sub
        End If

        If Query.EntryId > 0 And Query.RequestedEntry Is Nothing Then
            'User is requesting an Id for a document that doesn't exist
            plhContent.Controls.Add(New LiteralControl("<p class=""NormalRed"">Requesting a non-existent entry</p>"))
            Exit Sub
        End If

        ' log user access
        If Not IsPostBack And Query.EntryId <> -1 Then
            ' log user access
            Services.Subscription.SubscriptionsController.UserAccess(UserId, Query.EntryId)
        End If

        ' make sure a control was actually specified
        Select Case strControl.ToLower
            Case "{defaultview}"
                strControl = Settings.ModuleSettings.DefaultViewPane
            Case "{defaultedit}"
                strControl = Settings.ModuleSettings.DefaultEditPane
                If strControl = "" Then
                    strControl = "Welnovel/DMX/Edits/EditEntryPB.ascx"
                End If
        End Select
        If strControl = "" Then
            strControl = "Welnovel/DMX/Views/AjaxTwoPanel.ascx"
        End If

        Try

            ' attach selected control and set the path for future localization
            Dim ctl As UI.ModuleBase = CType(LoadControl(componentRootPath & strControl), UI.ModuleBase)
            ctl.Settings = Settings
            ctl.User = User
            ctl.Query = Query
            ctl.ModuleConfiguration = ModuleConfiguration
            With ctl
                .ModuleContext.Configuration = ModuleConfiguration
                .ID = System.IO.Path.GetFileNameWithoutExtension(strControl)
                plhContent.Controls.Add(ctl)
            End With

        Catch exc As Exception
            ' A common error should be checking if you have the correct path for the ascx

            ' in case of an error, call the DNN 5.3 routine ProcessModuleLoadException
            ' this shows the error message and writes the error to DNN's event log
            Exceptions.ProcessModuleLoadException("Error loading " & strControl, Me, exc, True)
        End Try


        ' setup RSS
        If Settings.ModuleSettings.RssEnabled Then
            If Settings.ModuleSettings.RssShowIcon Then
                hlRss.NavigateUrl = ResolveUrl("~/DesktopModules/Welnovel/DMX/DmxRss.aspx") & "?PortalId=" & PortalId.ToString & "&TabId=" & TabId.ToString & "&ModuleId=" & ModuleId.ToString

            ElseIf User.IsDocAdmin Then
                hlRss.NavigateUrl = ResolveUrl("~/DesktopModules/Welnovel/DMX/DmxRss.aspx") & "?PortalId=" & PortalId.ToString & "&TabId=" & TabId.ToString & "&ModuleId=" & ModuleId.ToString

            End If
        Else
            hlRss.Visible = False

        End If

    End Sub

    Private Function IsLocalAddress(ByVal url As String) As Boolean
        Dim target As Uri = Nothing
        If Not Uri.TryCreate(Request.Url, url, target) Then
            Return False
        End If
        Return String.Equals(target.Host, Request.Url.Host, StringComparison.OrdinalIgnoreCase)
    End Function

#End Region

#Region " Optional Interfaces "

    ''' <summary>
    ''' Registers the module actions required for interfacing with the portal framework
    ''' </summary>
    Public ReadOnly Property ModuleActions() As ModuleActionCollection Implements IActionable.ModuleActions
        Get
            Dim Actions As New ModuleActionCollection

            ' note that permissions checking is done by the collection, 
            ' and the ModuleContext is automatically passed to a control when it is loaded
            ' by the Portal Framework.

            'control panel
            Actions.Add(GetNextActionID, Localization.GetString("ControlPanel", LocalResourceFile), "OnlineHelp.Action", "", ResolveUrl("~/DesktopModules/Welnovel/DMX/images/16/preferences.png"), EditUrl("ControlPanel"), False, SecurityAccessLevel.Edit, True, False)

            'license
            Actions.Add(GetNextActionID, Localization.GetString("License", LocalResourceFile), "License", "", ResolveUrl("~/DesktopModules/Welnovel/DMX/images/16/box_software.png"), EditUrl("License"), False, SecurityAccessLevel.Host, True, False)

            'return collection
            Return Actions
        End Get
    End Property

#End Region


End Class
