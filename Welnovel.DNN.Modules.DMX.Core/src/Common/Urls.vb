Namespace Common

    ''' <summary>Building the addresses of the module's pages and files.</summary>
    Public Class Urls

        ''' <summary>
        ''' The full address (scheme and host of the current request) of an address of the site ("~/…" or
        ''' "/…"), as links need it that leave the page: a mailed download link, the installer's call of the site.
        ''' </summary>
        Public Shared Function CorrectUrl(ByVal url As String) As String
            If url Is Nothing Then Return url
            Return ResolveServerUrl(url)
        End Function

        ''' <summary>Resolves an application-relative ("~/") address against the site root; others stay as they are.</summary>
        Public Shared Function SiteUrl(ByVal url As String) As String
            If url Is Nothing Then Return url
            If url.StartsWith("~") Then
                Dim appPath As String = DotNetNuke.Common.Globals.ApplicationPath
                url = appPath.TrimEnd("/"c) & "/" & url.Substring(1).TrimStart("/"c)
            End If
            Return url
        End Function

        ''' <summary>An address of the site given relative to its root, e.g. "DesktopModules/x.aspx".</summary>
        Public Shared Function PortalUrl(ByVal path As String) As String
            Return SiteUrl("~/" & path.TrimStart("/"c))
        End Function

        ''' <summary>The address with scheme and host of the current request.</summary>
        Public Shared Function ResolveServerUrl(ByVal url As String) As String
            If url.Contains("://") Then Return url
            Dim requestUrl As Uri = HttpContext.Current.Request.Url
            Return requestUrl.GetLeftPart(UriPartial.Authority) & SiteUrl(url)
        End Function

        ''' <summary>
        ''' A page address with scheme and host: a relative navigate URL gets the portal alias in
        ''' front, without the application path that the navigate URL already holds.
        ''' </summary>
        Public Shared Function GetFullNavigateUrl(ByVal ApplicationPath As String, ByVal PortalAlias As String, ByVal Scheme As String, ByVal NavigateUrl As String) As String
            If NavigateUrl.Contains("://") Then Return NavigateUrl
            Dim host As String = PortalAlias
            If host.Contains("/") Then host = host.Substring(0, host.IndexOf("/"c))
            If Not NavigateUrl.StartsWith("/") Then NavigateUrl = CorrectUrl("~/" & NavigateUrl)
            Return Scheme & "://" & host & NavigateUrl
        End Function

        ''' <summary>The page of the portal's default module instance.</summary>
        Public Shared Function DMXUrl() As String
            Dim ps As DotNetNuke.Entities.Portals.PortalSettings = Globals.GetPortalSettings()
            Dim tabId As Integer = Settings.PortalSettings.GetPortalSettings(ps.PortalId).DefaultDMXTabId
            If tabId < 0 Then Return DotNetNuke.Common.Globals.NavigateURL()
            Return DotNetNuke.Common.Globals.NavigateURL(tabId)
        End Function

        ''' <summary>The page of a module instance showing an entry.</summary>
        Public Shared Function DMXUrl(ByVal EntryId As Integer, ByVal TabId As Integer, ByVal ModuleId As Integer) As String
            Return DotNetNuke.Common.Globals.NavigateURL(TabId, "", "EntryId=" & EntryId.ToString)
        End Function

        Public Shared Function DMXUrl(ByVal EntryId As Integer, ByVal TabId As Integer, ByVal ModuleId As Integer, ByVal AdditionalParameters As String) As String
            Return DotNetNuke.Common.Globals.NavigateURL(TabId, "", "EntryId=" & EntryId.ToString, AdditionalParameters)
        End Function

    End Class

End Namespace
