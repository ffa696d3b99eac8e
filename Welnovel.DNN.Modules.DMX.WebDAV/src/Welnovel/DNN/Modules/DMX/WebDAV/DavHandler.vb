' Runs the WebDAV engine for a request after two gates. If WebDAV is disabled for the portal, it
' stops without setting a status. If the current DMX user may not use WebDAV, it sets
' AccessDeniedResponse (code 420), which AuthenticationModule's end-of-request step turns into a
' 401 for WebDAV requests. Otherwise it sets the log level from the host debug setting and passes
' a new DavRequest and DavResponse to a fresh DavEngine. Each exit tags X-DMXDav-Handled with its
' reason.
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.WebDAV
Imports Welnovel.DNN.Modules.DMX.Common

Namespace Welnovel.DNN.Modules.DMX.WebDAV
Public Class DavHandler
    Implements IHttpHandler, IRequiresSessionState


    ''' <summary>
    ''' Reuse is possible because ProcessRequest keeps no instance state and creates its own engine
    ''' each time.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        partners.Framework.Logger.FileLogger.WriteMessage(partners.Framework.Logger.LogLevel.Debug, String.Format("Attempting handling of {0} {1}", context.Request.HttpMethod, context.Request.RawUrl))


        Dim app As HttpApplication = context.ApplicationInstance

        Try
            'Check if WebDAV is enables
            If Common.Settings.PortalSettings.GetPortalSettings(Commons.PortalId()).EnableWebDAV = False Then
                app.Response.AddHeader("X-DMXDav-Handled", "False - EnableWebDAV")
                partners.Framework.Logger.FileLogger.WriteMessage(partners.Framework.Logger.LogLevel.Debug, "WebDAV Disabled")
                Return
            End If
            'Check if user is a registered user
            If context.Request.Url.AbsolutePath <> "/" AndAlso (Security.DMXUser.GetCurrentUser.CanUseWebDAV = False) Then
                app.Response.AddHeader("X-DMXDav-Handled", "False - CanUseWebDAV")
                partners.Framework.Logger.FileLogger.WriteMessage(partners.Framework.Logger.LogLevel.Debug, "User Cannot Use WebDAV")
                Commons.SetResponse(app.Response, New AccessDeniedResponse)
                Return
            End If
            'Set log level
            Dim hostSettings As Common.Settings.HostSettings = Common.Settings.HostSettings.GetHostSettings
            ' The level is set through the logger type rather than an instance, so messages
            ' written earlier in this method use whatever level was already in place.
            If hostSettings.Debug Then
                partners.Framework.Logger.FileLogger.Level = partners.Framework.Logger.LogLevel.Debug
            Else
                partners.Framework.Logger.FileLogger.Level = partners.Framework.Logger.LogLevel.Off
            End If
        Catch ex As Exception
            partners.Framework.Logger.FileLogger.WriteMessage(partners.Framework.Logger.LogLevel.Error, ex.Message, ex.StackTrace)
            app.Response.AddHeader("X-DMXDav-Handled", "False - " + ex.Message)
            Return
        End Try


        Dim webDavEngine As DavEngine = New DavEngine()

        app.Response.AddHeader("X-DMXDav-Handled", "True")

        ' Engine.Run resolves paths through the overridden GetHierarchyItem.
        webDavEngine.Run(New DavRequest, New DavResponse)
    End Sub


End Class
End Namespace
