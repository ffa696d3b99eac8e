' Edits the grants that roles and users hold on permissions themselves, shown as a grid and kept
' in a PermissionPermissionCollection that callers set and read through Permissions. The protected
' overrides answer the base PermissionsGrid's questions: which permissions form the columns,
' whether a cell is checked or editable, and how a changed cell or a newly added user alters the
' collection. All of them read or change the single _permissionPermissions field. Across postbacks
' that field travels in view state as a "##"-joined string of '|'-separated keys, written by
' SaveViewState and parsed back by LoadViewState. Apart from LoadViewState, no member creates the
' collection, so it must be assigned first.
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Security.Roles
Imports DotNetNuke.Entities.Users
Imports System.Text

Namespace Security.Controls

    ''' <summary>
    ''' Cells pair a permission with a role or a user; each stored PermissionPermissionInfo is
    ''' identified by permission id and either a role id or a user id.
    ''' </summary>
    Public Class PermissionPermissionsGrid
        Inherits Controls.PermissionsGrid

#Region " Private Members "

        ''' <summary>
        ''' Current grants being edited. An absent record means not allowed, so a record exists only
        ''' for pairs that were granted at some point.
        ''' </summary>
        Private _permissionPermissions As PermissionPermissionCollection

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Reading this runs the base UpdatePermissions first, so the returned collection includes
        ''' changes made in the grid since the last flush.
        ''' </summary>
        Public Property Permissions() As PermissionPermissionCollection
            Get
                UpdatePermissions()
                Return _permissionPermissions
            End Get
            Set(ByVal Value As PermissionPermissionCollection)
                _permissionPermissions = Value
            End Set
        End Property

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Loads the stored grants for the current portal into the working collection, discarding
        ''' whatever it held.
        ''' </summary>
        Private Sub GetPermissionPermissions()
            _permissionPermissions = PermissionPermissionsController.GetPermissionPermissions(PortalId)
        End Sub

        ''' <summary>
        ''' Turns one key back into a record: index 0 holds AllowAccess, 1 the permission id, 3 the
        ''' role name, 4 the role id, 5 the user id and 6 the display name, while index 2 is
        ''' ignored. The permission's Addon, key and resource file come from a fresh lookup by id
        ''' rather than from the key. A short key or a non-numeric id throws.
        ''' </summary>
        Private Sub ParsePermissionKeys(ByVal Settings As String(), ByVal arrPermisions As ArrayList)

            Dim objPermissionPermission As New PermissionPermissionInfo
            Dim objPermissionInfo As permissionInfo = PermissionsController.GetPermission(Convert.ToInt32(Settings(1)))

            objPermissionPermission.Addon = objPermissionInfo.Addon
            objPermissionPermission.PermissionId = objPermissionInfo.PermissionId
            objPermissionPermission.PermissionKey = objPermissionInfo.PermissionKey
            objPermissionPermission.PortalId = PortalId
            objPermissionPermission.ResourceFile = objPermissionInfo.ResourceFile
            objPermissionPermission.RoleId = Convert.ToInt32(Settings(4))
            objPermissionPermission.RoleName = Settings(3)
            objPermissionPermission.AllowAccess = CBool(Settings(0))
            objPermissionPermission.UserId = Convert.ToInt32(Settings(5))
            objPermissionPermission.DisplayName = Settings(6)

            arrPermisions.Add(objPermissionPermission)

        End Sub

        ''' <summary>
        ''' Returns the first record whose permission id and role id both match, scanning the whole
        ''' list, or Nothing if none does.
        ''' </summary>
        Private Function PermissionHasRolePermission(ByVal permissionId As Integer, ByVal roleId As Integer) As PermissionPermissionInfo

            Dim intSlot As Integer
            Dim objPermissionPermission As PermissionPermissionInfo

            For intSlot = 0 To _permissionPermissions.Count - 1

                objPermissionPermission = _permissionPermissions(intSlot)

                If permissionId = objPermissionPermission.PermissionId And objPermissionPermission.RoleId = roleId Then

                    Return objPermissionPermission

                End If

            Next

            Return Nothing

        End Function

        ''' <summary>
        ''' Matches on user id instead. Role records store glbUserNothing as their UserId, so a role
        ''' record is returned only when userId equals that value.
        ''' </summary>
        Private Function PermissionHasUserPermission(ByVal permissionId As Integer, ByVal userId As Integer) As PermissionPermissionInfo

            Dim intSlot As Integer
            Dim objPermissionPermission As PermissionPermissionInfo

            For intSlot = 0 To _permissionPermissions.Count - 1

                objPermissionPermission = _permissionPermissions(intSlot)

                If permissionId = objPermissionPermission.PermissionId And objPermissionPermission.UserId = userId Then

                    Return objPermissionPermission

                End If

            Next

            Return Nothing

        End Function

#End Region

#Region " Protected Methods "

        ''' <summary>
        ''' Locks the administrator role's cell; GetPermission shows that cell as granted, so it
        ''' appears checked and cannot be changed.
        ''' </summary>
        Protected Overrides Function GetEnabled(ByVal objPerm As PermissionInfo, ByVal role As RoleInfo, ByVal column As Integer) As Boolean
            If role.RoleID = AdministratorRoleId Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Users' cells are always editable.
        ''' </summary>
        Protected Overrides Function GetEnabled(ByVal objPerm As PermissionInfo, ByVal user As UserInfo, ByVal column As Integer) As Boolean

            Return True
        End Function

        ''' <summary>
        ''' The administrator is reported as granted without looking at stored records. Any other
        ''' role uses its stored AllowAccess, and a role with no record is denied.
        ''' </summary>
        Protected Overrides Function GetPermission(ByVal objPerm As PermissionInfo, ByVal role As RoleInfo, ByVal column As Integer) As Boolean

            If role.RoleID = AdministratorRoleId Then

                Return True

            Else

                Dim modulePermission As permissionpermissionInfo = PermissionHasRolePermission(objPerm.PermissionId, role.RoleID)

                If modulePermission IsNot Nothing Then

                    Return modulePermission.AllowAccess

                Else

                    Return False

                End If

            End If

        End Function

        ''' <summary>
        ''' Depends solely on a record under this user's id; a permission the user has through a
        ''' role does not show here.
        ''' </summary>
        Protected Overrides Function GetPermission(ByVal objPerm As PermissionInfo, ByVal user As UserInfo, ByVal column As Integer) As Boolean

            Dim modulePermission As permissionpermissionInfo = PermissionHasUserPermission(objPerm.PermissionId, user.UserID)

            If modulePermission IsNot Nothing Then

                Return modulePermission.AllowAccess

            Else

                Return False

            End If

        End Function

        ''' <summary>
        ''' Columns come from the current portal's permissions, so the set shown changes with
        ''' PortalId.
        ''' </summary>
        Protected Overrides Function GetPermissions() As PermissionCollection

            Return PermissionsController.GetPermissionsByPortal(PortalId)

        End Function

        ''' <summary>
        ''' No user list is supplied here; the method returns Nothing.
        ''' </summary>
        Protected Overrides Function GetUsers() As ArrayList

            Return Nothing

        End Function


        ''' <summary>
        ''' Reverses SaveViewState. The first element is handed back to the base class, and the
        ''' second is the grant string. If the second is Nothing, the existing collection stays. If
        ''' it is empty, the collection becomes empty.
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
                        ' Example: "a|..##b|..." splits into the two keys "a|..." and "b|...",
                        ' giving two records in order.
                        Dim objPermisions() As String = Split(permissionKey, "##")

                        For intSlot As Integer = 0 To objPermisions.Length - 1
                            Dim objSettings() As String = Split(objPermisions(intSlot), "|")

                            ParsePermissionKeys(objSettings, portalModulePermissions)
                        Next
                    End If

                    _permissionPermissions = New permissionpermissionCollection(portalModulePermissions)
                End If
            End If
        End Sub
        ''' <summary>
        ''' UpdatePermissions runs first so the saved string carries the latest cell states. Each
        ''' record becomes one BuildKey string, with "##" written before every record except the
        ''' first, and an empty collection saves "".
        ''' </summary>
        Protected Overrides Function SaveViewState() As Object
            UpdatePermissions()

            Dim state(1) As Object

            state(0) = MyBase.SaveViewState
            Dim permissionKey As New StringBuilder
            Dim listing As Boolean = False

            For Each objPermission As PermissionPermissionInfo In _permissionPermissions
                If listing Then
                    permissionKey.Append("##")
                Else
                    listing = True
                End If

                ' The permission id is followed by -1 in the third position, which
                ' ParsePermissionKeys skips on the way back.
                permissionKey.Append(BuildKey(objPermission.AllowAccess, objPermission.PermissionId, -1, objPermission.RoleId, objPermission.RoleName, objPermission.UserId, objPermission.DisplayName))
            Next

            state(1) = permissionKey.ToString
            Return state
        End Function


        ''' <summary>
        ''' Changes a role's cell: the first matching record for this permission and role gets the
        ''' new value. If there is no match, a record is added only when access is being granted,
        ''' with UserId glbUserNothing and an empty display name. Unchecking a pair that has no
        ''' record leaves the collection unchanged.
        ''' </summary>
        Protected Overrides Sub UpdatePermission(ByVal permission As Permissions.PermissionInfo, ByVal roleId As Integer, ByVal roleName As String, ByVal allowAccess As Boolean)

            Dim objPermissionPermission As PermissionPermissionInfo
            Dim blnMatch As Boolean = False
            Dim intPermissionId As Integer = permission.PermissionId

            For Each objPermissionPermission In _permissionPermissions

                If objPermissionPermission.PermissionId = intPermissionId And objPermissionPermission.RoleId = roleId Then

                    objPermissionPermission.AllowAccess = allowAccess
                    blnMatch = True
                    Exit For

                End If

            Next

            If Not blnMatch And allowAccess Then

                objPermissionPermission = New PermissionPermissionInfo
                objPermissionPermission.Addon = permission.Addon
                objPermissionPermission.PermissionId = permission.PermissionId
                objPermissionPermission.PermissionKey = permission.PermissionKey
                objPermissionPermission.PortalId = PortalId
                objPermissionPermission.ResourceFile = permission.ResourceFile
                objPermissionPermission.RoleId = roleId
                objPermissionPermission.RoleName = roleName
                objPermissionPermission.AllowAccess = allowAccess
                objPermissionPermission.UserId = Common.Globals.glbUserNothing
                objPermissionPermission.DisplayName = Null.NullString

                _permissionPermissions.Add(objPermissionPermission)

            End If

        End Sub

        ''' <summary>
        ''' Same update-or-add rule for a user's cell, keyed on user id. An added record has RoleId
        ''' glbRoleNothing and no role name, and its Addon is not set.
        ''' </summary>
        Protected Overrides Sub UpdatePermission(ByVal permission As Permissions.PermissionInfo, ByVal displayName As String, ByVal userId As Integer, ByVal allowAccess As Boolean)

            Dim objPermissionPermission As PermissionPermissionInfo
            Dim blnMatch As Boolean = False
            Dim intPermissionId As Integer = permission.PermissionId

            For Each objPermissionPermission In _permissionPermissions

                If objPermissionPermission.PermissionId = intPermissionId And objPermissionPermission.UserId = userId Then

                    objPermissionPermission.AllowAccess = allowAccess
                    blnMatch = True
                    Exit For

                End If

            Next

            If Not blnMatch And allowAccess Then

                objPermissionPermission = New PermissionPermissionInfo
                objPermissionPermission.PermissionId = permission.PermissionId
                objPermissionPermission.PermissionKey = permission.PermissionKey
                objPermissionPermission.PortalId = PortalId
                objPermissionPermission.ResourceFile = permission.ResourceFile
                objPermissionPermission.RoleId = Common.Globals.glbRoleNothing
                objPermissionPermission.RoleName = Null.NullString
                objPermissionPermission.AllowAccess = allowAccess
                objPermissionPermission.UserId = userId
                objPermissionPermission.DisplayName = displayName

                _permissionPermissions.Add(objPermissionPermission)

            End If

        End Sub

        ''' <summary>
        ''' A user who already has any record, for whatever permission, is skipped entirely. A new
        ''' user gets one record for each permission passed in, allowed only where the key is VIEW.
        ''' Example: three permissions of which one is VIEW add three records, one allowed and two
        ''' denied.
        ''' </summary>
        Protected Overrides Sub AddPermission(ByVal permissions As PermissionCollection, ByVal user As UserInfo)

            Dim objPermissionPermission As PermissionPermissionInfo
            Dim blnFound As Boolean = False

            For Each objPermissionPermission In _permissionPermissions
                If objPermissionPermission.UserId = user.UserID Then
                    blnFound = True
                    Exit For
                End If
            Next

            If Not blnFound Then

                For Each permission As PermissionInfo In permissions.Values

                    objPermissionPermission = New PermissionPermissionInfo
                    objPermissionPermission.PermissionId = permission.PermissionId
                    objPermissionPermission.PermissionKey = permission.PermissionKey
                    objPermissionPermission.PortalId = PortalId
                    objPermissionPermission.ResourceFile = permission.ResourceFile
                    objPermissionPermission.RoleId = Common.Globals.glbRoleNothing
                    objPermissionPermission.RoleName = Null.NullString
                    If permission.PermissionKey = DefaultPermissionTypes.VIEW Then
                        objPermissionPermission.AllowAccess = True
                    Else
                        objPermissionPermission.AllowAccess = False
                    End If
                    objPermissionPermission.UserId = user.UserID
                    objPermissionPermission.DisplayName = user.DisplayName

                    _permissionPermissions.Add(objPermissionPermission)
                Next

            End If

        End Sub

        ''' <summary>
        ''' Adds nothing beyond the base class behaviour.
        ''' </summary>
        Protected Overrides Sub CreateChildControls()
            MyBase.CreateChildControls()
        End Sub


        ''' <summary>
        ''' Has no body, so calling it on this grid neither builds anything nor runs the base
        ''' version.
        ''' </summary>
        Public Overrides Sub GenerateDataGrid()

        End Sub

#End Region

    End Class


End Namespace
