' Shared constants and helpers for the WebDAV code: the current portal id, the path segment the
' portal alias adds after the host, the cached assembly version, and copying a WebDAV response's
' status onto an HttpResponse. Module members are reachable unqualified across the namespace,
' which is how AuthenticationModule reads WebDAVVersion.
Imports System.Web.Security
Imports System.Web
Imports DotNetNuke.Entities.Modules

Namespace Welnovel.DNN.Modules.DMX.WebDAV
Module Commons

    Public Const DAVHANDLER_PATH = "path"
    Public Const DAVMODULE_KEY As String = "dmxdav"
    Public Const ERR_EXCEPTION = "Error: "
    Private Const ENGINELOGFILE_FMT = "{0}Portals\_default\DMX\Log\{1}"
    Private Const DAVLOGFILE_FMT = "{0}\Portals\{1}\"
    Public Const DMXDavCookie As String = "dmxdavcookie"
    Public Const LOGON_USER_VARIABLE As String = "LOGON_USER"
    Public Const DMXDAV_LOGHANDLE As String = "DMXDAV"
    Public ReadOnly Property PortalId() As Integer
        Get
            Return Welnovel.DNN.Modules.DMX.Common.Globals.GetPortalSettings.PortalId
        End Get
    End Property

    ''' <summary>
    ''' Removes the request host from the portal alias and ensures a trailing slash. For example,
    ''' alias "host/dnn" on host "host" gives "/dnn/", and an alias equal to the host gives "/".
    ''' With no current portal settings it returns "".
    ''' </summary>
    Public Function GetSubdirectory() As String
        If Not DotNetNuke.Framework.ServiceLocator(Of DotNetNuke.Entities.Portals.IPortalController, DotNetNuke.Entities.Portals.PortalController).Instance.GetCurrentPortalSettings Is Nothing Then
            Dim subDirectory As String = DotNetNuke.Framework.ServiceLocator(Of DotNetNuke.Entities.Portals.IPortalController, DotNetNuke.Entities.Portals.PortalController).Instance.GetCurrentPortalSettings.PortalAlias.HTTPAlias.Replace(HttpContext.Current.Request.Url.Host, "").Replace("//", "/")
            If Not subDirectory.EndsWith("/") Then subDirectory += "/"
            Return subDirectory
        Else
            Return ""
        End If
    End Function

    Private _WebDAVVersion As String = Nothing

    ''' <summary>
    ''' Read once and cached in the module field. A failure caches "", so the lookup is not tried
    ''' again.
    ''' </summary>
    Public ReadOnly Property WebDAVVersion() As String
        Get
            If _WebDAVVersion Is Nothing Then
                Try
                    _WebDAVVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
                Catch ex As Exception
                    _WebDAVVersion = ""
                End Try
            End If
            Return _WebDAVVersion
        End Get
    End Property

    ''' <summary>
    ''' Copies only the status code and description; headers and body are left as they are.
    ''' </summary>
    Public Sub SetResponse(ByRef response As HttpResponse, ByVal webDavResponse As System.Web.WebDAV.Server.Response.WebDAVResponse)
        response.StatusCode = webDavResponse.Code
        response.StatusDescription = webDavResponse.Description
    End Sub

End Module
End Namespace
