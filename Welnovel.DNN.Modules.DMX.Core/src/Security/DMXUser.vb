#Region " Imports "

Imports System.Collections.Generic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Framework
Imports DotNetNuke.Instrumentation
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Services.Search

Imports Welnovel.DNN.Modules.DMX.Security.ApplicationPermissions

#End Region

Namespace Security
    ''' <summary>
    ''' Portal user plus module rights. Because the UserID property here hides the base one,
    ''' MyBase.UserID holds the real id while UserID may hold the portal administrator's id.
    ''' </summary>
    <Serializable()> _
    Public Class DMXUser
        Inherits UserInfo

#Region "Private Members"

        Private _IsInGodMode As Boolean = False
        Private _IsDocAdmin As Boolean = False
        Private _CanUseWebDAV As Boolean = False
        ''' <summary>
        ''' Hides the inherited UserID. It starts at -1, the id the code treats as anonymous, until
        ''' LoadUser sets it.
        ''' </summary>
        Private _UserID As Integer = -1
        ''' <summary>
        ''' Remains Nothing when LoadUser exits early for want of a portal. HasPermission checks for
        ''' that case.
        ''' </summary>
        Private _ApplicationPermissions As List(Of String)

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Builds the rights for the user of the current request.
        ''' </summary>
        Public Sub New()
            LoadUser(Nothing)
        End Sub

        ''' <summary>
        ''' LoadUser takes the user ByVal, so the caller's reference is never replaced, even though
        ''' this parameter is ByRef.
        ''' </summary>
        Public Sub New(ByRef user As UserInfo)
            LoadUser(user)
        End Sub

#End Region

#Region "Private Functions"

        ''' <summary>
        ''' The order of steps matters. It copies the profile, then decides god mode and the
        ''' effective UserID, and only then looks up permissions. The permissions lookup therefore
        ''' runs under the administrator's id for superusers.
        ''' </summary>
        Private Sub LoadUser(ByVal user As UserInfo)
            If user Is Nothing Then
                user = UserController.Instance.GetCurrentUserInfo()
            End If

            AffiliateID = user.AffiliateID
            DisplayName = Common.Globals.GetAString(user.DisplayName)
            Email = Common.Globals.GetAString(user.Email)
            FirstName = Common.Globals.GetAString(user.FirstName)
            IsSuperUser = user.IsSuperUser
            LastName = Common.Globals.GetAString(user.LastName)
            Membership = user.Membership
            PortalID = user.PortalID
            Profile = user.Profile
            Roles = user.Roles
            ' MyBase is needed here because a bare UserID refers to the hiding property declared
            ' in this class.
            MyBase.UserID = user.UserID
            ' This starts equal to the real id. The superuser branch below may replace it.
            UserID = user.UserID
            Username = Common.Globals.GetAString(user.Username)

            If Me.IsSuperUser Then
                IsInGodMode = True
                Try
                    ' A superuser acts as the portal administrator. The current portal settings
                    ' are tried first; without them the administrator is read from the portal for
                    ' PortalID.
                    UserID = PortalController.Instance.GetCurrentPortalSettings().AdministratorId
                Catch ex As Exception
                    ' This fallback is used when current portal settings are unavailable. If no
                    ' portal is found, UserID keeps the superuser's own id.
                    Dim objPortal As PortalInfo = (New PortalController).GetPortal(PortalID)
                    If Not objPortal Is Nothing Then
                        UserID = objPortal.AdministratorId
                    End If
                End Try
            ElseIf UserID > -1 Then
                Dim objPortal As PortalInfo = (New PortalController).GetPortal(PortalID)
                ' Non-super users get god mode through the portal's administrator role. Anonymous
                ' users (UserID -1) skip this check.
                If Me.IsInRole(objPortal.AdministratorRoleName) Then
                    IsInGodMode = True
                End If
            End If

            ' Anonymous users without a portal take the portal from the current request. Without request settings
            ' the method exits, leaving ApplicationPermissions as Nothing and all flags False.
            If UserID = -1 AndAlso PortalID = Null.NullInteger Then
                Try
                    ' If this succeeds, the permissions are then looked up for UserID -1 in the
                    ' request's portal.
                    PortalID = PortalController.Instance.GetCurrentPortalSettings().PortalId
                Catch ex As Exception
                    Exit Sub
                End Try
            End If

            'Get the application permissions
            ApplicationPermissions = ApplicationPermissionsController.GetApplicationPermissionsForUser(PortalID, UserID)

            'Can Use WebDAV
            If IsInGodMode Then
                ' God mode grants both flags whatever permissions are stored, but it adds nothing
                ' to ApplicationPermissions itself.
                CanUseWebDAV = True
                IsDocAdmin = True
            Else
                ' List.Contains compares strings with case sensitivity, so the stored key must be
                ' exactly "WEBDAV" or "DOCADMIN".
                If ApplicationPermissions.Contains("WEBDAV") Then
                    CanUseWebDAV = True
                End If
                If ApplicationPermissions.Contains("DOCADMIN") Then
                    IsDocAdmin = True
                End If
            End If
        End Sub

#End Region

#Region "Public Functions"

        ''' <summary>
        ''' Only the loaded key list is consulted. God mode does not make this return True, and an
        ''' early exit in LoadUser makes it return False for every key.
        ''' </summary>
        Public Function HasPermission(ByVal permissionKey As String) As Boolean
            Return ApplicationPermissions IsNot Nothing AndAlso ApplicationPermissions.Contains(permissionKey)
        End Function

#End Region

#Region "Public Properties"

        Public Property IsInGodMode() As Boolean
            Get
                Return _IsInGodMode
            End Get
            Set(ByVal Value As Boolean)
                _IsInGodMode = Value
            End Set
        End Property

        Public Property IsDocAdmin() As Boolean
            Get
                Return _IsDocAdmin
            End Get
            Set(ByVal Value As Boolean)
                _IsDocAdmin = Value
            End Set
        End Property

        Public Property CanUseWebDAV() As Boolean
            Get
                Return _CanUseWebDAV
            End Get
            Set(ByVal Value As Boolean)
                _CanUseWebDAV = Value
            End Set
        End Property

        ''' <summary>
        ''' Code holding a UserInfo reference reads the base id, while code holding a DMXUser
        ''' reference reads this value. For a superuser the two can differ.
        ''' </summary>
        Public Property UserID() As Integer
            Get
                Return _UserID
            End Get
            Set(ByVal Value As Integer)
                _UserID = Value
            End Set
        End Property

        ''' <summary>
        ''' Setting a new list does not recompute CanUseWebDAV or IsDocAdmin. Those flags are fixed
        ''' by LoadUser.
        ''' </summary>
        Public Property ApplicationPermissions() As List(Of String)
            Get
                Return _ApplicationPermissions
            End Get
            Set(ByVal Value As List(Of String))
                _ApplicationPermissions = Value
            End Set
        End Property

#End Region

#Region "Public Static Functions"

        ''' <summary>
        ''' Returns a cached DMXUser for the request's user, building and caching one on a miss. The
        ''' key format matches GetUser, so both methods share cache entries.
        ''' </summary>
        Public Shared Function GetCurrentUser() As DMXUser
            Dim objUserInfo As UserInfo = UserController.Instance.GetCurrentUserInfo()

            ' Key is "DMXUser{portal}-{user}", e.g. "DMXUser0-5". Cached users keep their computed
            ' rights until the cache entry is removed.
            Dim UserKey As String = String.Format("DMXUser{0}-{1}", objUserInfo.PortalID, objUserInfo.UserID)

            Dim User As DMXUser = Nothing
            Try
                ' A cache entry of another type makes CType throw. The empty Catch turns that into
                ' a miss, and the user is then rebuilt.
                User = CType(DataCache.GetCache(UserKey), DMXUser)
            Catch
            End Try

            If User Is Nothing Then
                ' Passing the already-read UserInfo means LoadUser does not query the current user
                ' again.
                User = New DMXUser(objUserInfo)
                DataCache.SetCache(UserKey, objUserInfo)
                ' This uses the same key as the line above, so the DMXUser replaces the UserInfo
                ' stored there and is what later lookups find.
                DataCache.SetCache(UserKey, User)
            End If

            Return User
        End Function

        ''' <summary>
        ''' Looks up a user by portal and id. For example, portalId 0 and userId 5 give the key
        ''' "DMXUser0-5", the same key GetCurrentUser uses for that user.
        ''' </summary>
        Public Shared Function GetUser(ByVal portalId As Integer, ByVal userId As Integer) As DMXUser
            Dim UserKey As String = String.Format("DMXUser{0}-{1}", portalId, userId)

            Dim User As DMXUser = Nothing
            Try
                User = CType(DataCache.GetCache(UserKey), DMXUser)
            Catch
            End Try

            If User Is Nothing Then
                ' A miss loads the user from the store before the rights are computed.
                Dim objUser As UserInfo = UserController.GetUserById(portalId, userId)

                ' An unknown user id still yields a DMXUser, built from an empty UserInfo in the
                ' requested portal, and it is cached under the requested key.
                If objUser Is Nothing Then
                    objUser = New UserInfo
                    objUser.PortalID = portalId
                End If

                ' An empty UserInfo from the branch above has UserID -1 unless it was set
                ' elsewhere, so the user goes through LoadUser's anonymous path.
                User = New DMXUser(objUser)
                DataCache.SetCache(UserKey, User)
            End If

            Return User
        End Function

        ''' <summary>
        ''' The key comes from the passed user's PortalID and UserID. On a hit, the cached object is
        ''' returned and any newer data on the passed user is ignored.
        ''' </summary>
        Public Shared Function GetUser(ByVal user As UserInfo) As DMXUser
            Dim UserKey As String = String.Format("DMXUser{0}-{1}", user.PortalID, user.UserID)

            Dim result As DMXUser = Nothing
            Try
                result = CType(DataCache.GetCache(UserKey), DMXUser)
            Catch
            End Try

            If result Is Nothing Then
                ' Rights are computed from the passed user only on a cache miss.
                result = New DMXUser(user)
                DataCache.SetCache(UserKey, result)
            End If

            Return result
        End Function

#End Region

    End Class
End Namespace
