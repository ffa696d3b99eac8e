' Authenticates WebDAV requests in the ASP.NET pipeline and shapes the challenge sent back when
' they fail. On AuthenticateRequest it wraps the context in an AuthenticationRequest and keeps the
' dmxdavcookie in step with the signed-in user. It then resolves a DNN UserInfo from the Windows
' identity, the dav cookie or the DNN cookie, and otherwise checks Digest and then Basic headers,
' marking an unresolved WebDAV request 401, or 421 for a stale nonce. On EndRequest the _app and
' _request fields left by the first handler decide which WWW-Authenticate header to add, and those
' codes are turned into 401. Non-WebDAV requests get only the cookie upkeep.
Imports System.Web


Namespace Welnovel.DNN.Modules.DMX.WebDAV
Public Class AuthenticationModule
    Implements IHttpModule
    ''' <summary>
    ''' Filled by app_OnAuthenticateRequest and read by app_OnEndRequest, AttachCookie,
    ''' CurrentUserEquals and GetRealm, so those depend on that handler having run first for the
    ''' current request.
    ''' </summary>
    Private _app As HttpApplication
    Private _request As AuthenticationRequest

    Private Shared _WebDAVVersion As String = Nothing

    ''' <summary>
    ''' ASP.NET raises AuthenticateRequest before EndRequest, which is the order the shared fields
    ''' need.
    ''' </summary>
    Public Sub Init(ByVal application As System.Web.HttpApplication) Implements System.Web.IHttpModule.Init
        AddHandler application.AuthenticateRequest, AddressOf app_OnAuthenticateRequest
        AddHandler application.EndRequest, AddressOf app_OnEndRequest
    End Sub


    Private Sub app_OnAuthenticateRequest(ByVal source As Object, ByVal eventArgs As System.EventArgs)
        Try
            'Create an AuthenticationRequest object for the current requests
            _app = DirectCast(source, HttpApplication)
            _request = New AuthenticationRequest(_app.Context)
            'If the DavCookie exists, check that the user matches the cookie
            If _request.DavCookiePresent Then
                If CurrentUserEquals(_request.DavCookieUsername) = False Then
                    'Active user doesn't match, recreate the cookie
                    'If the user is not authenticated, AttachCookie will check for authentication
                    If _app.Request.IsAuthenticated Then AttachCookie(_request.PortalSettings.PortalId)
                End If
            Else
                'If there is no cookie and the user is authenticated, we create one
                If _app.Request.IsAuthenticated Then AttachCookie(_request.PortalSettings.PortalId)
            End If
            'Only process WebDAV request
            If _request.IsWebDAVRequest = False Then Exit Sub

            'Check if user as already been authenticated through windows security
            If _request.IsWindowsAuthenticated = True Then
                ' The Windows branch only logs and maps the identity to a DNN user in
                ' Items("UserInfo"); it returns in every case without setting a status, so even a
                ' user who is not found is not challenged here.
                If _app.Context.User Is Nothing Then
                    partners.Framework.Logger.FileLogger.WriteMessage(partners.Framework.Logger.LogLevel.Debug, "Context.User is null")
                ElseIf _app.Context.User.Identity Is Nothing Then
                    partners.Framework.Logger.FileLogger.WriteMessage(partners.Framework.Logger.LogLevel.Debug, "Context.User.Identity is null")
                ElseIf _app.Context.User.Identity.Name Is Nothing Then
                    partners.Framework.Logger.FileLogger.WriteMessage(partners.Framework.Logger.LogLevel.Debug, "Context.User.Identity.Name is null")
                Else
                    partners.Framework.Logger.FileLogger.WriteMessage(partners.Framework.Logger.LogLevel.Debug, "Context.User.Identity.Name = " + _app.Context.User.Identity.Name)
                    If _request.PortalSettings Is Nothing Then
                        partners.Framework.Logger.FileLogger.WriteMessage(partners.Framework.Logger.LogLevel.Debug, "PortalSettings is null")
                    Else
                        ' When no DNN user has this name in the portal, nothing is stored in
                        ' Items("UserInfo").
                        Dim user As DotNetNuke.Entities.Users.UserInfo = DotNetNuke.Entities.Users.UserController.GetUserByName(_request.PortalSettings.PortalId, _app.Context.User.Identity.Name)
                        If user IsNot Nothing Then
                            partners.Framework.Logger.FileLogger.WriteMessage(partners.Framework.Logger.LogLevel.Debug, "Setting user " + user.Username)
                            System.Web.HttpContext.Current.Items("UserInfo") = user
                        Else
                            partners.Framework.Logger.FileLogger.WriteMessage(partners.Framework.Logger.LogLevel.Debug, "User " + _app.Context.User.Identity.Name + " not found")
                        End If
                    End If
                End If
                Return
            Else
                ' The user named in the cookie is stored even if the lookup returns Nothing, and
                ' the method returns before the 401 at the end, so the response keeps its status.
                If _request.DavCookiePresent Then
                    partners.Framework.Logger.FileLogger.WriteMessage(partners.Framework.Logger.LogLevel.Info, "Dmxdav cookie exists.")
                    Dim user As DotNetNuke.Entities.Users.UserInfo
                    user = DotNetNuke.Entities.Users.UserController.GetUserByName(_request.PortalSettings.PortalId, _request.DavCookieUsername)
                    System.Web.HttpContext.Current.Items("UserInfo") = user
                    Return
                ElseIf _request.DNNCookieExists And _request.PortalSettings IsNot Nothing Then
                    ' The name comes from HttpContext.Current.User, not from _request.
                    partners.Framework.Logger.FileLogger.WriteMessage(partners.Framework.Logger.LogLevel.Info, "Retrieving identity from DNN cookie with username: " + System.Web.HttpContext.Current.User.Identity.Name)
                    Dim MyUser As DotNetNuke.Entities.Users.UserInfo
                    MyUser = DotNetNuke.Entities.Users.UserController.GetUserByName(_request.PortalSettings.PortalId, System.Web.HttpContext.Current.User.Identity.Name)
                    System.Web.HttpContext.Current.Items("UserInfo") = MyUser
                    Return
                Else
                    ' A valid digest sets Context.User and stops. A stale nonce sets 421, which
                    ' app_OnEndRequest answers with a stale=true challenge. Any other digest
                    ' failure skips the Basic check, which needs the Basic method, and reaches the
                    ' 401 below.
                    If _request.AuthorizationMethod = AuthenticationRequest.AuthMethod.Digest Then
                        'Create the DigestAuthentication object from the request
                        Dim digestAuth As New DigestAuthentication(_request.DigestAuthentication)
                        'Auth worked as expected
                        If digestAuth.IsValid Then
                            _app.Context.User = digestAuth.User
                            Return
                            'The Digest nonce is stale (time/count expired)
                        ElseIf digestAuth.IsNonceStale Then
                            _app.Response.StatusCode = 421
                            Return
                        End If
                    End If

                    If _request.AuthorizationMethod = AuthenticationRequest.AuthMethod.Basic Then
                        Dim basicAuth As New BasicAuthentication(_request.BasicAuthentication)
                        If basicAuth.IsValid Then
                            _app.Context.User = basicAuth.User
                            Return
                        End If
                    End If
                End If
            End If
            ' Reached only when no branch above returned, so app_OnEndRequest will add a challenge
            ' for this request.
            _app.Response.StatusCode = 401

        Catch e As Exception
            ' After an exception only WebDAV requests are set to 401; other requests keep their
            ' status.
            DotNetNuke.Services.Exceptions.Exceptions.LogException(e)
            If _request IsNot Nothing AndAlso _request.IsWebDAVRequest Then _app.Response.StatusCode = 401
        End Try
    End Sub

    Private Sub app_OnEndRequest(ByVal source As Object, ByVal eventArgs As System.EventArgs)
        Try
            If _request.IsWebDAVRequest = False Then Exit Sub
            ' Status 302, 401 and 420 (the code AccessDeniedResponse sets) all become 401. Headers
            ' and body are cleared first, so no redirect Location or page content goes out with
            ' the challenge. Digest is offered only when password retrieval is enabled, Basic only
            ' on secure requests, and otherwise the 401 carries no WWW-Authenticate header.
            Select Case _app.Response.StatusCode
                Case 302, 401, 420
                    _app.Response.ClearHeaders()
                    _app.Response.ClearContent()
                    If DotNetNuke.Security.Membership.MembershipProviderConfig.PasswordRetrievalEnabled = True Then
                        Dim nonce As String = DigestAuthentication.CreateNewNonce()
                        _app.Response.AddHeader("WWW-Authenticate", String.Format("Digest realm=""{0}"", nonce=""{1}"",  opaque=""0000000000000000"", stale=false, algorithm=MD5, qop=""auth""", GetRealm(), nonce))
                        partners.Framework.Logger.FileLogger.WriteMessage(partners.Framework.Logger.LogLevel.Debug, String.Format("Digest realm=""{0}"", nonce=""{1}"",  opaque=""0000000000000000"", stale=false, algorithm=MD5, qop=""auth""", GetRealm(), nonce))
                    ElseIf _request.IsSecure = True Then
                        _app.Response.AddHeader("WWW-Authenticate", String.Format("Basic realm=""{0}""", GetRealm()))
                    End If
                    _app.Response.StatusCode = 401
                ' Headers are not cleared here; stale=true tells a Digest client it may retry with
                ' the new nonce. Without password retrieval the 401 goes out with no challenge.
                Case 421
                    If DotNetNuke.Security.Membership.MembershipProviderConfig.PasswordRetrievalEnabled = True Then
                        Dim nonce As String = DigestAuthentication.CreateNewNonce()
                        _app.Response.AddHeader("WWW-Authenticate", String.Format("Digest realm=""{0}"", nonce=""{1}"",  opaque=""0000000000000000"", stale=true, algorithm=MD5, qop=""auth""", GetRealm(), nonce))
                        partners.Framework.Logger.FileLogger.WriteMessage(partners.Framework.Logger.LogLevel.Debug, String.Format("Digest realm=""{0}"", nonce=""{1}"",  opaque=""0000000000000000"", stale=true, algorithm=MD5, qop=""auth""", GetRealm(), nonce))
                    End If
                    _app.Response.StatusCode = 401
            End Select

            'Send back the DMXDav version in a header
            _app.Response.AddHeader("MS-Author-Via", "DAV")
            _app.Response.AddHeader("X-DMXDav-Version", WebDAVVersion)

        Catch ex As Exception
            DotNetNuke.Services.Exceptions.Exceptions.LogException(ex)
        End Try
    End Sub

    Public Sub Dispose() Implements System.Web.IHttpModule.Dispose
    End Sub

    ''' <summary>
    ''' Builds a persistent forms ticket that lives WebDAVCookieTimeout hours (for example 8 gives
    ''' now plus 8 hours) and carries the identity name as user data. It encrypts the ticket into a
    ''' cookie whose expiry matches the ticket.
    ''' </summary>
    Private Sub AttachCookie(ByVal PortalId As Integer)
        partners.Framework.Logger.FileLogger.WriteMessage(partners.Framework.Logger.LogLevel.Info, "Set cookie for authenticated request. Identity: " + _app.Context.User.Identity.Name)
        'Create an authentication ticket
        Dim MyTicket As New System.Web.Security.FormsAuthenticationTicket( _
            1, _
            "dmxdavcookie", _
            DateTime.Now, _
            DateTime.Now.AddHours(Common.Settings.PortalSettings.GetPortalSettings(PortalId).WebDAVCookieTimeout), _
            True, _
            _app.Context.User.Identity.Name)
        'Create a cookie with the contents of the encrypted ticket
        Dim MyCookieContents As String = System.Web.Security.FormsAuthentication.Encrypt(MyTicket)
        'Create the cookie object
        Dim MyCookie As New HttpCookie("dmxdavcookie", MyCookieContents)
        'Set the cookie to expire with the ticket
        MyCookie.Expires = MyTicket.Expiration
        MyCookie.Path = MyTicket.CookiePath
        'Add the cookie
        _app.Response.Cookies.Add(MyCookie)
        ' Keeps _request in step, so code later in this request sees the new cookie user.
        _request.DavCookieUsername = _app.Context.User.Identity.Name
    End Sub

    ''' <summary>
    ''' False when no principal is attached, so a cookie then counts as mismatched.
    ''' </summary>
    Private Function CurrentUserEquals(ByVal username As String) As Boolean
        If _app.Context.User Is Nothing Then Return False
        Return (_app.Context.User.Identity.Name = username)
    End Function

    ''' <summary>
    ''' The realm is the portal id and portal name joined by "@", for example portal 0 named Home
    ''' gives "0@Home"; without portal settings a fixed realm is used.
    ''' </summary>
    Private Function GetRealm() As String
        If _request.PortalSettings IsNot Nothing Then
            Return String.Format("{0}@{1}", _request.PortalSettings.PortalId, _request.PortalSettings.PortalName)
        Else
            Return "DMXDavServer"
        End If
    End Function

End Class
End Namespace
