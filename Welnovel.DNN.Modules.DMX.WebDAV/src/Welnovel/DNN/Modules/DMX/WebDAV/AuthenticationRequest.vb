Imports Welnovel.DNN.Modules.DMX
Imports DotNetNuke
Imports System
Imports System.Text.RegularExpressions
Imports System.Web.Security
Imports DotNetNuke.Common
Imports DotNetNuke.Entities.Portals
Imports partners.Framework.Logger
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Namespace Welnovel.DNN.Modules.DMX.WebDAV
	''' <summary>
	''' Wraps one HttpContext and exposes facts about its request that WebDAV authentication needs:
	''' the user agent, the Authorization header and its scheme, the dmxdavcookie value and the
	''' username inside it, the forms cookie, a Windows logon, the verb and whether the path targets
	''' dmxdav.axd. Most values are read from the request on first access and cached in private
	''' fields, so one instance serves a single request. The detected scheme gates the Basic and
	''' Digest parsers: each is built from the cached header and verb only when the scheme matches,
	''' and stays Nothing otherwise.
	''' </summary>
	Public Class AuthenticationRequest

#Region "Properties"
        Public ReadOnly Property Context As HttpContext
				Get
						Return _Context
				End Get
        End Property

        Public ReadOnly Property Request As HttpRequest
				Get
						Return _Request
				End Get
        End Property

        Public ReadOnly Property IsSecure As Boolean
				Get
						Return _IsSecure
				End Get
        End Property

#End Region

#Region "Member Properties"

				''' <summary>
				''' An empty string also marks "not yet read", so a request with no or an empty user
				''' agent is read again on every access.
				''' </summary>
				Private _agent As String = ""

				Public ReadOnly Property Agent As String
						Get
								If _agent = "" Then
										_agent = Request.UserAgent
								End If
								Return _agent
						End Get
				End Property

				Private _authorizationMethod As AuthMethod = AuthMethod.NotPresent

				''' <summary>
				''' Nothing means not yet read; a missing header is cached as an empty string so
				''' later checks need no null handling.
				''' </summary>
				Private _authorizationHeader As String = Nothing

				Public ReadOnly Property AuthorizationHeader As String
						Get
								If _authorizationHeader Is Nothing Then
										_authorizationHeader = Request.Headers("Authorization")
										If _authorizationHeader Is Nothing Then
												_authorizationHeader = ""
										End If
								End If
								Return _authorizationHeader
						End Get
				End Property

        ''' <summary>
        ''' NotPresent is both a result and the "not yet detected" marker, so detection reruns while
        ''' the header is absent, and setting NotPresent makes it rerun on the next read.
        ''' </summary>
        Public Property AuthorizationMethod As AuthMethod
				Get
						If _authorizationMethod = AuthMethod.NotPresent Then
								If AuthorizationHeader = "" Then
										_authorizationMethod = AuthMethod.NotPresent
								ElseIf AuthorizationHeader.StartsWith("basic", StringComparison.OrdinalIgnoreCase) Then
										_authorizationMethod = AuthMethod.Basic
								ElseIf AuthorizationHeader.StartsWith("digest", StringComparison.OrdinalIgnoreCase) Then
										_authorizationMethod = AuthMethod.Digest
								Else
										_authorizationMethod = AuthMethod.Unknown
								End If
						End If
						Return _authorizationMethod
				End Get
                Set(value As AuthMethod)
                    _authorizationMethod = value
                End Set
        End Property


		'''<summary>returns the client dav cookie as a string. An empty string if no cookie.</summary>
        Private _davCookie As String = Nothing
        Public ReadOnly Property DavCookie As String
				Get
						If _davCookie Is Nothing Then
								If Request.Cookies("dmxdavcookie") Is Nothing Then
										_davCookie = ""
								Else
										_davCookie = Request.Cookies("dmxdavcookie").Value
										' Keeps only the leading run of uppercase hex digits; the
										' pattern always succeeds, so "3FA9z1" becomes "3FA9" and
										' a value starting with a non-hex character becomes empty.
										_davCookie = Regex.Match(_davCookie, "^([0-9A-F])*").Value
								End If
						End If

						Return _davCookie
				End Get
        End Property

        Public ReadOnly Property DavCookiePresent As Boolean
				Get
						Return Not DavCookie = ""
				End Get
        End Property

		'''<summary>stores the username backing the dmx cookie.  This should be set for the httpapplicationsend request event to
		'''update the dav cookie as necessary.</summary>
        Private _davCookieUsername As String = Nothing
        Public Property DavCookieUsername As String
				Get
						If _davCookieUsername Is Nothing Then
								Dim ft As FormsAuthenticationTicket = Nothing
								Try
										' The cookie is read as an encrypted forms ticket whose
										' UserData holds the username; any exception here,
										' including from an empty cookie, caches an empty string.
										ft = FormsAuthentication.Decrypt(DavCookie)
										_davCookieUsername = ft.UserData
								Catch ex As Exception
										_davCookieUsername = ""
								End Try
						End If
						Return _davCookieUsername
				End Get
                Set(value As String)
                    _davCookieUsername = value
                End Set
        End Property

        Private _formsTicket As FormsAuthenticationTicket = Nothing

        Public ReadOnly Property DNNCookieExists As Boolean
				Get
						Return (Request.Cookies(FormsAuthentication.FormsCookieName) IsNot Nothing)
				End Get
        End Property

		'''<summary>returns whether the current request carries a windows logon user.</summary>
        Public ReadOnly Property IsWindowsAuthenticated As Boolean
				Get
						Return Request.ServerVariables("LOGON_USER").Length > 0
				End Get
        End Property


        Private _digestAuthentication As DigestAuthenticationRequest = Nothing

        Private _basicAuthentication As BasicAuthenticationRequest = Nothing

        Private _isWebDavRequest As Boolean = False

        Private _isWebDavRequestChecked As Boolean = False

        Private _requestVerb As String = Nothing

        Public ReadOnly Property RequestVerb As String
				Get
						If _requestVerb Is Nothing Then
								_requestVerb = Request.HttpMethod.ToUpper()
						End If
						Return _requestVerb
				End Get
        End Property

        Public ReadOnly Property IsWebDAVRequest As Boolean
				Get
						If Not _isWebDavRequestChecked Then
								' Case-insensitive substring test, so any local path containing
								' dmxdav.axd counts; the separate checked flag lets a False result
								' be cached too.
								If Request.Url.LocalPath.ToLower().IndexOf("dmxdav.axd") > -1 Then
										_isWebDavRequest = True
								End If
								_isWebDavRequestChecked = True
						End If
						Return _isWebDavRequest
				End Get
        End Property

        Public ReadOnly Property DigestAuthentication As DigestAuthenticationRequest
				Get
						' Built once and only for a Digest header; for any other scheme this
						' returns Nothing, so callers must test for that. The raw header is
						' written to the debug log.
						If (_digestAuthentication Is Nothing) AndAlso (AuthorizationMethod = AuthMethod.Digest) Then
								_digestAuthentication = New DigestAuthenticationRequest(AuthorizationHeader, RequestVerb)
								FileLogger.WriteMessage(LogLevel.Debug, AuthorizationHeader)
						End If
						Return _digestAuthentication
				End Get
        End Property

        Public ReadOnly Property BasicAuthentication As BasicAuthenticationRequest
				Get
						If (_basicAuthentication Is Nothing) AndAlso (AuthorizationMethod = AuthMethod.Basic) Then
								_basicAuthentication = New BasicAuthenticationRequest(AuthorizationHeader, RequestVerb)
								FileLogger.WriteMessage(LogLevel.Debug, "Basic authorization header received")
						End If
						Return _basicAuthentication
				End Get
        End Property

#End Region

#Region "Constructors"

        Private _Context As HttpContext = Nothing

        Private _Request As HttpRequest = Nothing

        Private _IsSecure As Boolean = False

        ''' <summary>
        ''' Captures the request and its HTTPS flag up front; context must not be Nothing, because
        ''' every lazy property reads through the stored request.
        ''' </summary>
        Public Sub New(ByVal context As HttpContext)
				_Context = context
				_Request = context.Request
				_IsSecure = Request.IsSecureConnection
        End Sub

        Private _portalSettings As PortalSettings = Nothing

        Private _portalSettingsRetrieved As Boolean = False

        Public Function PortalSettings() As PortalSettings
				' A separate flag is needed because the retrieved settings may be Nothing, which
				' would otherwise trigger a lookup on every call.
				If Not _portalSettingsRetrieved Then
						_portalSettings = Common.Globals.GetPortalSettings()
						_portalSettingsRetrieved = True
				End If
				Return _portalSettings
        End Function

        ''' <summary>
        ''' NotPresent is zero, the field's default, and doubles as the undetected state used by
        ''' AuthorizationMethod.
        ''' </summary>
        Public Enum AuthMethod
				NotPresent = 0
				Basic = 1
				Digest = 2
				Unknown = 3
        End Enum

#End Region

    End Class
End Namespace
