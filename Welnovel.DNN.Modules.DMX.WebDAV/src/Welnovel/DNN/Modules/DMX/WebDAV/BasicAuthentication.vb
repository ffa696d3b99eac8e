Imports DotNetNuke.Security
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Framework
Imports DotNetNuke.Security.Membership
Imports DotNetNuke.Common
Imports System
Imports System.Collections.Generic
Imports System.Web
Imports DotNetNuke.Security.Roles
Imports System.Linq
Namespace Welnovel.DNN.Modules.DMX.WebDAV
	''' <summary>
	''' Checks a parsed Basic username and password against the DNN membership store for the current
	''' portal as soon as it is constructed, then exposes the outcome through IsValid and User. On
	''' success it logs the user into the portal, stores the UserInfo in the request items under
	''' "UserInfo", and builds a generic principal carrying the user's role names with
	''' authentication type "Basic". When the login is rejected, IsValid stays False and User stays
	''' Nothing.
	''' </summary>
	Public Class BasicAuthentication

        Public Property Request As BasicAuthenticationRequest = Nothing

        Private _IsValid As Boolean = False
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _IsValid
            End Get
        End Property

        Public Property User As System.Security.Principal.IPrincipal = Nothing

        Public Sub New(ByVal request As BasicAuthenticationRequest)
				MyBase.New()
				Me.Request = request
				' Authentication runs in the constructor, so IsValid and User are final once the
				' object exists.
				AuthenticateRequest()
        End Sub

        Private Sub AuthenticateRequest()
				Portal = PortalSettings.Current
				If Not HttpContext.Current.Request.UserHostAddress Is Nothing Then
						IPAddress = HttpContext.Current.Request.UserHostAddress
				End If
				Dim loginStatus As UserLoginStatus
				' An empty verification code is passed; loginStatus is filled by reference and
				' decides whether the method continues.
				Dim user As UserInfo = UserController.ValidateUser(Portal.PortalId, Request.Username, Request.Password, "", Portal.PortalName, IPAddress, loginStatus)

				' Failure, lockout and unapproved accounts stop here; success, superuser, both
				' insecure-password statuses and any unlisted status fall through to the user
				' check.
				Select Case loginStatus
						Case UserLoginStatus.LOGIN_SUCCESS
						Case UserLoginStatus.LOGIN_SUPERUSER
						Case UserLoginStatus.LOGIN_FAILURE
								Exit Sub
						Case UserLoginStatus.LOGIN_USERLOCKEDOUT
								Exit Sub
						Case UserLoginStatus.LOGIN_USERNOTAPPROVED
								Exit Sub
						Case UserLoginStatus.LOGIN_INSECUREADMINPASSWORD
						Case UserLoginStatus.LOGIN_INSECUREHOSTPASSWORD
				End Select

				'Get the current user 
				If user IsNot Nothing Then
						Me.LoginUser(user)
						HttpContext.Current.Items("UserInfo") = user

						Dim objRoleProvider As RoleProvider
						Dim objUserRoles As IList(Of UserRoleInfo)
						objRoleProvider = RoleProvider.Instance()
						objUserRoles = objRoleProvider.GetUserRoles(user, True)

						Dim roles = objUserRoles.Select(Function(u) u.RoleName).ToArray()

						_IsValid = True
						' The identity name is read back from the current-user service after the
						' UserInfo was placed in the request items, not taken from user directly.
						_User = New System.Security.Principal.GenericPrincipal(New System.Security.Principal.GenericIdentity(ServiceLocator(Of IUserController, UserController).Instance.GetCurrentUserInfo().Username, "Basic"), roles)

				End If
        End Sub

		'Log in with the provided user
        Private Function LoginUser(ByVal objUser As UserInfo) As Boolean
            ' Uses Portal and IPAddress captured at the start of AuthenticateRequest, so both must
            ' be set before this is called.
            UserController.UserLogin(Portal.PortalId, objUser, Portal.PortalName, IPAddress, False)
            Dim Bypass As Boolean
				Return Bypass
		End Function


		'Determine Port ID and Portal
        Private _Portal As PortalSettings = Nothing
        Private Property Portal As PortalSettings
            Get
                Return _Portal
            End Get
            Set(value As PortalSettings)
                _Portal = value
            End Set
        End Property


		'Get User IP Address
        Private _IPAddress As String = ""
        Private Property IPAddress As String
            Get
                Return _IPAddress
            End Get
            Set(value As String)
                _IPAddress = value
            End Set
        End Property


    End Class
End Namespace
