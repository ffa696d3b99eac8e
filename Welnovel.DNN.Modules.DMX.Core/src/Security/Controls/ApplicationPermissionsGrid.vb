' Edits the application-level permission grants of roles and users in a grid, keeping them in an
' ApplicationPermissionCollection that the caller assigns and reads back through Permissions. The
' overrides are the hooks the base PermissionsGrid calls. GetPermissions supplies the permission
' list, GetPermission and GetEnabled give each cell's checked and editable state, and the
' UpdatePermission overloads and AddPermission write changes, all through the shared
' _applicationPermissions field. Between postbacks the collection is kept as one delimited string
' in view state, written by SaveViewState and rebuilt by LoadViewState with ParsePermissionKeys.
' Only LoadViewState creates a new collection; every other member expects one to be assigned
' already.
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Security.ApplicationPermissions
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Security.Roles
Imports DotNetNuke.Entities.Users
Imports System.Text

Namespace Security.Controls

    ''' <summary>
    ''' Grid whose cells pair a permission with either a role or a user; each stored
    ''' ApplicationPermissionInfo is keyed by permission id plus a role id or a user id.
    ''' </summary>
    Public Class ApplicationPermissionsGrid
        Inherits Controls.PermissionsGrid

#Region " Private Members "

        ''' <summary>
        ''' Working set of grants. A record exists only for pairs that were granted or later
        ''' toggled, and a missing record reads as not allowed.
        ''' </summary>
        Private _applicationPermissions As ApplicationPermissionCollection

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' The getter first calls the base UpdatePermissions so edits still pending in the grid
        ''' reach the collection before it is returned.
        ''' </summary>
        Public Property Permissions() As ApplicationPermissionCollection
            Get
                UpdatePermissions()
                Return _applicationPermissions
            End Get
            Set(ByVal Value As ApplicationPermissionCollection)
                _applicationPermissions = Value
            End Set
        End Property

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Replaces the working collection with the grants stored for the current portal.
        ''' </summary>
        Private Sub GetApplicationPermissions()
            _applicationPermissions = ApplicationPermissionsController.GetApplicationPermissions(PortalId)
        End Sub

        ''' <summary>
        ''' Rebuilds one record from a single '|'-split key written by SaveViewState: index 0 is
        ''' AllowAccess, 1 the permission id, 3 the role name, 4 the role id, 5 the user id and 6
        ''' the display name, and index 2 is not read. Addon, PermissionKey and ResourceFile are not
        ''' in the key but are looked up again from the permission id. A key with fewer than seven
        ''' fields or a non-numeric id throws here.
        ''' </summary>
        Private Sub ParsePermissionKeys(ByVal Settings As String(), ByVal arrPermisions As ArrayList)

            Dim objApplicationPermission As New ApplicationPermissionInfo
            Dim objPermissionInfo As PermissionInfo = PermissionsController.GetPermission(Convert.ToInt32(Settings(1)))

            objApplicationPermission.Addon = objPermissionInfo.Addon
            objApplicationPermission.PermissionId = objPermissionInfo.PermissionId
            objApplicationPermission.PermissionKey = objPermissionInfo.PermissionKey
            objApplicationPermission.PortalId = PortalId
            objApplicationPermission.ResourceFile = objPermissionInfo.ResourceFile
            objApplicationPermission.RoleId = Convert.ToInt32(Settings(4))
            objApplicationPermission.RoleName = Settings(3)
            objApplicationPermission.AllowAccess = CBool(Settings(0))
            objApplicationPermission.UserId = Convert.ToInt32(Settings(5))
            objApplicationPermission.DisplayName = Settings(6)

            arrPermisions.Add(objApplicationPermission)

        End Sub

        ''' <summary>
        ''' Linear scan that returns the first record with this permission id and role id, or
        ''' Nothing when there is none.
        ''' </summary>
        Private Function ApplicationHasRolePermission(ByVal permissionId As Integer, ByVal roleId As Integer) As ApplicationPermissionInfo

            Dim intSlot As Integer
            Dim objApplicationPermission As ApplicationPermissionInfo

            For intSlot = 0 To _applicationPermissions.Count - 1

                objApplicationPermission = _applicationPermissions(intSlot)

                If permissionId = objApplicationPermission.PermissionId And objApplicationPermission.RoleId = roleId Then

                    Return objApplicationPermission

                End If

            Next

            Return Nothing

        End Function

        ''' <summary>
        ''' Same scan keyed on user id. Role records carry glbUserNothing as UserId, so they match
        ''' only when userId equals that value.
        ''' </summary>
        Private Function ApplicationHasUserPermission(ByVal permissionId As Integer, ByVal userId As Integer) As ApplicationPermissionInfo

            Dim intSlot As Integer
            Dim objApplicationPermission As ApplicationPermissionInfo

            For intSlot = 0 To _applicationPermissions.Count - 1

                objApplicationPermission = _applicationPermissions(intSlot)

                If permissionId = objApplicationPermission.PermissionId And objApplicationPermission.UserId = userId Then

                    Return objApplicationPermission

                End If

            Next

            Return Nothing

        End Function

#End Region

#Region " Protected Methods "

        ''' <summary>
        ''' The administrator role's cell is never editable, which pairs with GetPermission
        ''' reporting it as always granted.
        ''' </summary>
        Protected Overrides Function GetEnabled(ByVal objPerm As PermissionInfo, ByVal role As RoleInfo, ByVal column As Integer) As Boolean
            If role.RoleID = AdministratorRoleId Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Every user cell stays editable.
        ''' </summary>
        Protected Overrides Function GetEnabled(ByVal objPerm As PermissionInfo, ByVal user As UserInfo, ByVal column As Integer) As Boolean

            Return True
        End Function

        ''' <summary>
        ''' The administrator shows as allowed whatever is stored. For other roles the stored
        ''' AllowAccess is used, and a missing record counts as denied.
        ''' </summary>
        Protected Overrides Function GetPermission(ByVal objPerm As PermissionInfo, ByVal role As RoleInfo, ByVal column As Integer) As Boolean

            If role.RoleID = AdministratorRoleId Then

                Return True

            Else

                Dim modulePermission As ApplicationPermissionInfo = ApplicationHasRolePermission(objPerm.PermissionId, role.RoleID)

                If modulePermission IsNot Nothing Then

                    Return modulePermission.AllowAccess

                Else

                    Return False

                End If

            End If

        End Function

        ''' <summary>
        ''' A user's cell reflects only a record stored under that user id; role membership is not
        ''' consulted here.
        ''' </summary>
        Protected Overrides Function GetPermission(ByVal objPerm As PermissionInfo, ByVal user As UserInfo, ByVal column As Integer) As Boolean

            Dim modulePermission As ApplicationPermissionInfo = ApplicationHasUserPermission(objPerm.PermissionId, user.UserID)

            If modulePermission IsNot Nothing Then

                Return modulePermission.AllowAccess

            Else

                Return False

            End If

        End Function

        ''' <summary>
        ''' Lists the permissions for portal id -1 rather than the current PortalId, so the columns
        ''' are the same on every portal.
        ''' </summary>
        Protected Overrides Function GetPermissions() As PermissionCollection

            Return PermissionsController.GetPermissionsByPortal(-1)

        End Function

        ''' <summary>
        ''' Returns Nothing; this grid supplies no user list of its own.
        ''' </summary>
        Protected Overrides Function GetUsers() As ArrayList

            Return Nothing

        End Function


        ''' <summary>
        ''' Restores the two-element array from SaveViewState. Element 0 goes to the base class and
        ''' element 1 is the grant string. A null element 1 leaves the current collection untouched,
        ''' while an empty string yields an empty collection.
        ''' </summary>
        Protected Overrides Sub LoadViewState(savedState As Object)
            If savedState IsNot Nothing Then
                Dim stateArray As Object() = DirectCast(savedState, Object())

                If stateArray(0) IsNot Nothing Then
                    MyBase.LoadViewState(stateArray(0))
                End If
                If stateArray(1) IsNot Nothing Then
                    Dim portalModulePermissions As New ArrayList

                    Dim permissionKey As String = CType(stateArray(1), String)
                    If permissionKey <> "" Then
                        ' Example: "k1##k2" gives two keys, and each is split on '|' and parsed
                        ' into one record.
                        Dim objPermisions() As String = Split(permissionKey, "##")

                        For intSlot As Integer = 0 To objPermisions.Length - 1
                            Dim objSettings() As String = Split(objPermisions(intSlot), "|")

                            ParsePermissionKeys(objSettings, portalModulePermissions)
                        Next
                    End If

                    _applicationPermissions = New ApplicationPermissionCollection(portalModulePermissions)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Flushes grid edits with UpdatePermissions first so the saved string matches the checked
        ''' cells. It then stores the base state next to one key per record, joined by "##" with no
        ''' separator before the first. An empty collection saves an empty string.
        ''' </summary>
        Protected Overrides Function SaveViewState() As Object
            UpdatePermissions()

            Dim state(1) As Object

            state(0) = MyBase.SaveViewState
            Dim permissionKey As New StringBuilder
            Dim listing As Boolean = False

            For Each objPermission As ApplicationPermissionInfo In _applicationPermissions
                If listing Then
                    permissionKey.Append("##")
                Else
                    listing = True
                End If

                ' The third BuildKey argument is -1, a position ParsePermissionKeys never reads
                ' back.
                permissionKey.Append(BuildKey(objPermission.AllowAccess, objPermission.PermissionId, -1, objPermission.RoleId, objPermission.RoleName, objPermission.UserId, objPermission.DisplayName))
            Next

            state(1) = permissionKey.ToString
            Return state
        End Function


        ''' <summary>
        ''' Role cell change: the first record for this permission and role takes the new
        ''' AllowAccess. When none exists, only a grant adds one, as a role record with UserId
        ''' glbUserNothing and no display name. Clearing an absent grant adds nothing, since absence
        ''' already reads as denied. Example: granting permission 5 to role 3 twice adds one record
        ''' and then updates it.
        ''' </summary>
        Protected Overrides Sub UpdatePermission(ByVal permission As Permissions.PermissionInfo, ByVal roleId As Integer, ByVal roleName As String, ByVal allowAccess As Boolean)

            Dim objApplicationPermission As ApplicationPermissionInfo
            Dim blnMatch As Boolean = False
            Dim intPermissionId As Integer = permission.PermissionId

            For Each objApplicationPermission In _applicationPermissions

                If objApplicationPermission.PermissionId = intPermissionId And objApplicationPermission.RoleId = roleId Then

                    objApplicationPermission.AllowAccess = allowAccess
                    blnMatch = True
                    Exit For

                End If

            Next

            If Not blnMatch And allowAccess Then

                objApplicationPermission = New ApplicationPermissionInfo
                objApplicationPermission.Addon = permission.Addon
                objApplicationPermission.PermissionId = permission.PermissionId
                objApplicationPermission.PermissionKey = permission.PermissionKey
                objApplicationPermission.PortalId = PortalId
                objApplicationPermission.ResourceFile = permission.ResourceFile
                objApplicationPermission.RoleId = roleId
                objApplicationPermission.RoleName = roleName
                objApplicationPermission.AllowAccess = allowAccess
                objApplicationPermission.UserId = Common.Globals.glbUserNothing
                objApplicationPermission.DisplayName = Null.NullString

                _applicationPermissions.Add(objApplicationPermission)

            End If

        End Sub

        ''' <summary>
        ''' User cell change with the same match-or-add rule keyed on user id. New records carry
        ''' RoleId glbRoleNothing and no role name, and Addon is left unset.
        ''' </summary>
        Protected Overrides Sub UpdatePermission(ByVal permission As Permissions.PermissionInfo, ByVal displayName As String, ByVal userId As Integer, ByVal allowAccess As Boolean)

            Dim objApplicationPermission As ApplicationPermissionInfo
            Dim blnMatch As Boolean = False
            Dim intPermissionId As Integer = permission.PermissionId

            For Each objApplicationPermission In _applicationPermissions

                If objApplicationPermission.PermissionId = intPermissionId And objApplicationPermission.UserId = userId Then

                    objApplicationPermission.AllowAccess = allowAccess
                    blnMatch = True
                    Exit For

                End If

            Next

            If Not blnMatch And allowAccess Then

                objApplicationPermission = New ApplicationPermissionInfo
                objApplicationPermission.PermissionId = permission.PermissionId
                objApplicationPermission.PermissionKey = permission.PermissionKey
                objApplicationPermission.PortalId = PortalId
                objApplicationPermission.ResourceFile = permission.ResourceFile
                objApplicationPermission.RoleId = Common.Globals.glbRoleNothing
                objApplicationPermission.RoleName = Null.NullString
                objApplicationPermission.AllowAccess = allowAccess
                objApplicationPermission.UserId = userId
                objApplicationPermission.DisplayName = displayName

                _applicationPermissions.Add(objApplicationPermission)

            End If

        End Sub

        ''' <summary>
        ''' Adds a chosen user only once: if any record already has this user id, for any
        ''' permission, nothing is added. Otherwise one record is created per permission passed in,
        ''' allowed only for the VIEW key. Example: VIEW and EDIT give two records, VIEW allowed and
        ''' EDIT denied.
        ''' </summary>
        Protected Overrides Sub AddPermission(ByVal permissions As PermissionCollection, ByVal user As UserInfo)

            Dim objApplicationPermission As ApplicationPermissionInfo
            Dim blnFound As Boolean = False

            For Each objApplicationPermission In _applicationPermissions
                If objApplicationPermission.UserId = user.UserID Then
                    blnFound = True
                    Exit For
                End If
            Next

            If Not blnFound Then

                For Each permission As PermissionInfo In permissions.Values

                    objApplicationPermission = New ApplicationPermissionInfo
                    objApplicationPermission.PermissionId = permission.PermissionId
                    objApplicationPermission.PermissionKey = permission.PermissionKey
                    objApplicationPermission.PortalId = PortalId
                    objApplicationPermission.ResourceFile = permission.ResourceFile
                    objApplicationPermission.RoleId = Common.Globals.glbRoleNothing
                    objApplicationPermission.RoleName = Null.NullString
                    If permission.PermissionKey = DefaultPermissionTypes.VIEW Then
                        objApplicationPermission.AllowAccess = True
                    Else
                        objApplicationPermission.AllowAccess = False
                    End If
                    objApplicationPermission.UserId = user.UserID
                    objApplicationPermission.DisplayName = user.DisplayName

                    _applicationPermissions.Add(objApplicationPermission)
                Next

            End If

        End Sub

        ''' <summary>
        ''' Defers entirely to the base class.
        ''' </summary>
        Protected Overrides Sub CreateChildControls()
            MyBase.CreateChildControls()
        End Sub

        ''' <summary>
        ''' Empty override, so a call on this grid does no work and the base implementation is not
        ''' run.
        ''' </summary>
        Public Overrides Sub GenerateDataGrid()

        End Sub

#End Region

    End Class

End Namespace
