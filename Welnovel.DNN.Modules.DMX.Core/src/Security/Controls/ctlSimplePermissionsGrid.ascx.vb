' Shows a DotNetNuke permissions grid whose cell state comes from the control's own
' SimplePermissionCollection instead of the base grid's data. On a first request, setting
' AllowRoles loads that collection for the portal and ModuleID. On postbacks the collection is
' rebuilt from view state, which stores it as one "##"-separated string. The overrides
' GetPermissions, GetEnabled and GetPermission supply the columns and the cell values, and
' UpdatePermission applies one role's allow or deny to the collection. Callers read the result
' through Permissions or the PermissionString indexer, both of which first call the base
' UpdatePermissions.
Imports System.Text

Imports DotNetNuke.Security
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Localization

Namespace Security.Controls
Public Class SimplePermissionsGrid
    Inherits DotNetNuke.Security.Permissions.Controls.PermissionsGrid

#Region " Private Members "
    Private _InheritViewPermissionsFromCollection As Boolean = False
    Private _allowRoles As String = ""
    Private _ModuleID As Integer = -1
    ''' <summary>
    ''' Holds the granted role/permission pairs. It is replaced wholesale by GetSimplePermissions,
    ''' LoadViewState and UpdatePermission rather than edited in place.
    ''' </summary>
    Private SimplePermissions As Permissions.SimplePermissionCollection
    ''' <summary>
    ''' Set only in GetPermissions and otherwise 0, so the inherit-view checks in GetEnabled and
    ''' GetPermission rely on GetPermissions having run first.
    ''' </summary>
    Private _ViewColumnIndex As Integer
    Private _hasUpdated As Boolean = False
    ''' <summary>
    ''' When True, the administrator role's cells are shown as granted and disabled, so that role
    ''' cannot be unticked.
    ''' </summary>
    Private _adminBlocked As Boolean = True
#End Region

#Region "Public Properties"
    Public Property AdminBlocked As Boolean
        Get
            Return _adminBlocked
        End Get
        Set(value As Boolean)
            _adminBlocked = value
        End Set
    End Property
    Public Property InheritViewPermissionsFromCollection As Boolean
        Get
            Return _InheritViewPermissionsFromCollection
        End Get
        Set(value As Boolean)
            _InheritViewPermissionsFromCollection = value
        End Set
    End Property

    Public Property ModuleID As Integer
        Get
            Return _ModuleID
        End Get
        Set(value As Integer)
            _ModuleID = value
        End Set
    End Property

    Public Property AllowRoles As String
        Get
            Return _allowRoles
        End Get
        Set(value As String)
            _allowRoles = value
            ' The collection is loaded from the controller only on the first request. On postbacks
            ' LoadViewState supplies it instead, so setting AllowRoles again does not discard the
            ' restored entries.
            If Not Page.IsPostBack Then
                GetSimplePermissions()
            End If
        End Set
    End Property


    Public ReadOnly Property Permissions As Permissions.SimplePermissionCollection
        Get
            ' This calls the base UpdatePermissions on every read, while the indexer below does so
            ' at most once per instance.
            MyBase.UpdatePermissions()
            Return SimplePermissions
        End Get
    End Property

#End Region

End Class

End Namespace

#Region " Interface "

Namespace Security.Controls
Partial Public Class SimplePermissionsGrid

    Inherits DotNetNuke.Security.Permissions.Controls.PermissionsGrid

    ''' <summary>
    ''' Returns the IDs of the roles holding the permission whose key matches, each followed by ";".
    ''' For example, roles 0 and 5 give "0;5;", and no match gives an empty string.
    ''' </summary>
    Default Public ReadOnly Property PermissionString(ByVal PermissionKey As String) As String
        Get
            ' Guarded by _hasUpdated, so repeated lookups of different keys run the base update
            ' only once.
            If _hasUpdated = False Then
                MyBase.UpdatePermissions()
                _hasUpdated = True
            End If
            Dim builder As New StringBuilder
            Dim objPermCtl As New DotNetNuke.Security.Permissions.PermissionController

            For Each objPerm As DotNetNuke.Security.Permissions.PermissionInfo In Welnovel.DNN.Modules.DMX.Security.Permissions.SimplePermissionController.GetPermissions

                ' SYSTEM_MODULE_DEFINITION permissions are skipped here as in GetPermissions, so
                ' the indexer and the grid columns see the same set.
                If objPerm.PermissionCode <> "SYSTEM_MODULE_DEFINITION" Then
                    If objPerm.PermissionKey = PermissionKey Then
                        For Each mPerm As Permissions.SimplePermissionInfo In SimplePermissions
                            If mPerm.PermissionId = objPerm.PermissionID Then
                                builder.Append(mPerm.RoleID.ToString + ";")
                            End If
                        Next
                    End If

                End If

            Next
            Return builder.ToString
        End Get

    End Property
    Private Sub GetSimplePermissions()

        Dim objSPctrl As New Permissions.SimplePermissionController
        ' An empty AllowRoles gives an empty collection without calling the controller.
        If AllowRoles = "" Then
            SimplePermissions = New Permissions.SimplePermissionCollection
            Exit Sub
        End If


        SimplePermissions = objSPctrl.GetSimplePermissionsCollection(AllowRoles, MyBase.PortalId, ModuleID)
    End Sub
    ''' <summary>
    ''' Does a linear scan and returns the first entry matching both the permission and the role, or
    ''' Nothing. Any later duplicates are ignored.
    ''' </summary>
    Private Function ModuleHasPermission(ByVal permissionID As Integer, ByVal roleId As Integer) As Permissions.SimplePermissionInfo
        Dim index As Integer
        Dim objPermission As Permissions.SimplePermissionInfo

        For index = 0 To SimplePermissions.Count - 1
            objPermission = CType(SimplePermissions(index), Permissions.SimplePermissionInfo)

            If objPermission.RoleID = roleId And permissionID = objPermission.PermissionId Then
                Return objPermission
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds one granted entry from a split view-state record. Field 1 is the permission ID, field
    ''' 2 the SimplePermissionID, field 3 the role name and field 4 the role ID; field 0 is not
    ''' read.
    ''' </summary>
    Private Sub ParsePermissionKeys(ByVal Settings As String(), ByVal arrPermisions As ArrayList)

        Dim objRoleCtl As New DotNetNuke.Security.Roles.RoleController
        Dim objSpermCtrl As New Permissions.SimplePermissionController

        Dim objPermissionInfo As New Permissions.SimplePermissionInfo
        ' Convert.ToInt32 throws on a non-numeric field, so a malformed record aborts the whole
        ' view-state load.
        objPermissionInfo.PermissionId = Convert.ToInt32(Settings(1))
        objPermissionInfo.RoleID = Convert.ToInt32(Settings(4))
        ' An empty ID field marks an entry not yet stored, and it is recorded as -1.
        If Settings(2) = "" Then
            objPermissionInfo.SimplePermissionID = -1
        Else
            objPermissionInfo.SimplePermissionID = Convert.ToInt32(Settings(2))
        End If
        objPermissionInfo.RoleName = Settings(3)
        ' Every restored entry is marked as allowed, whatever was saved in field 0.
        objPermissionInfo.AllowAccess = True

        arrPermisions.Add(objPermissionInfo)


    End Sub

    Protected Overrides Function GetEnabled(ByVal objPerm As DotNetNuke.Security.Permissions.PermissionInfo, ByVal role As DotNetNuke.Security.Roles.RoleInfo, ByVal column As Integer) As Boolean
        Dim blnEnabled As Boolean
        ' The inherited view column is always disabled. For other columns, the administrator row
        ' is disabled only while AdminBlocked is set.
        If Me.InheritViewPermissionsFromCollection = True And column = _ViewColumnIndex Then
            blnEnabled = False
        Else
            If AdminBlocked Then
                If role.RoleID = AdministratorRoleId Then blnEnabled = False Else blnEnabled = True
            Else
                blnEnabled = True
            End If
        End If
        Return blnEnabled
    End Function

    Protected Overrides Function GetPermission(ByVal objPerm As DotNetNuke.Security.Permissions.PermissionInfo, ByVal role As DotNetNuke.Security.Roles.RoleInfo, ByVal column As Integer) As Boolean
        Dim blnHasPermission As Boolean
        ' Reports the inherited view column as unticked, and the blocked administrator row as
        ' ticked regardless of the collection. Every other cell takes AllowAccess from the first
        ' matching entry, or False when there is none.
        If Me.InheritViewPermissionsFromCollection = True And column = _ViewColumnIndex Then
            blnHasPermission = False
        Else
            If AdminBlocked = True And role.RoleID = AdministratorRoleId Then
                blnHasPermission = True
            Else
                Dim objPerminfo As Permissions.SimplePermissionInfo = ModuleHasPermission(objPerm.PermissionID, role.RoleID)
                If Not objPerminfo Is Nothing Then
                    blnHasPermission = objPerminfo.AllowAccess
                Else
                    blnHasPermission = False
                End If
            End If
        End If

        Return blnHasPermission

    End Function

    Protected Overrides Function GetPermissions() As ArrayList
        Dim objPermCtrl As New DotNetNuke.Security.Permissions.PermissionController
        Dim arrPermissions As ArrayList = Welnovel.DNN.Modules.DMX.Security.Permissions.SimplePermissionController.GetPermissions
        Dim arrFilteredPermissions As New ArrayList
        For Each objPerm As DotNetNuke.Security.Permissions.PermissionInfo In arrPermissions
            ' Drops SYSTEM_MODULE_DEFINITION permissions from the column list.
            If objPerm.PermissionCode <> "SYSTEM_MODULE_DEFINITION" Then
                arrFilteredPermissions.Add(objPerm)
            End If
        Next

        'Determine the index of the ALLOW column
        Dim index As Integer
        For index = 0 To arrFilteredPermissions.Count - 1
            If CType(arrFilteredPermissions(index), DotNetNuke.Security.Permissions.PermissionInfo).PermissionKey = "ALLOW" Then
                ' This is one past the ALLOW entry's position in the filtered list, so ALLOW at
                ' index 2 gives 3. If ALLOW occurs more than once, the last one wins, and if it is
                ' absent the index stays 0.
                _ViewColumnIndex = index + 1
            End If
        Next

        Return arrFilteredPermissions

    End Function

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        If savedState IsNot Nothing Then

            Dim state() As Object = CType(savedState, Object())

            ' The state array layout must match SaveViewState: 0 is the base state, 2 is the
            ' inherit flag and 3 is the serialized permissions. Slot 1 is ignored.
            If Not state(0) Is Nothing Then MyBase.LoadViewState(state(0))
            If Not state(2) Is Nothing Then InheritViewPermissionsFromCollection = CType(state(2), Boolean)
            If Not state(3) Is Nothing Then

                Dim arrSimplePermissions As New ArrayList

                Dim strSimplePermissions As String = CType(state(3), String)
                ' An empty string gives an empty collection, not Nothing, so later loops over
                ' SimplePermissions still work.
                If strSimplePermissions <> "" Then
                    Dim arrKeys As String() = Split(strSimplePermissions, "##")
                    Dim key As String

                    For Each key In arrKeys
                        Dim SettingValues As String() = Split(key, "|")
                        ParsePermissionKeys(SettingValues, arrSimplePermissions)
                    Next
                End If

                SimplePermissions = New Permissions.SimplePermissionCollection(arrSimplePermissions)


            End If
        End If
    End Sub
    Protected Overrides Function SaveViewState() As Object
        ' Dim state(3) creates four slots, indexes 0 to 3.
        Dim state(3) As Object

        state(0) = MyBase.SaveViewState
        state(1) = Null.NullInteger 'obsolete
        state(2) = InheritViewPermissionsFromCollection

        Dim builder As New StringBuilder
        Dim hasAdded As Boolean = False

        For Each objPerm As Permissions.SimplePermissionInfo In SimplePermissions
            ' A "##" separator is placed only between entries, so LoadViewState's Split yields
            ' exactly one record per entry. Inside a record, fields are split on "|".
            If hasAdded Then
                builder.Append("##")
            Else
                hasAdded = True
            End If
            builder.Append(BuildKey(objPerm.AllowAccess, objPerm.PermissionId, objPerm.SimplePermissionID, objPerm.RoleID, objPerm.RoleName))
        Next
        state(3) = builder.ToString

        Return state

    End Function

    ''' <summary>
    ''' Rebuilds the collection, keeping every entry for other permission/role pairs. For the given
    ''' pair it keeps only the first existing entry when access is allowed, and drops all of them
    ''' when it is not.
    ''' </summary>
    Protected Overrides Sub UpdatePermission(ByVal permission As DotNetNuke.Security.Permissions.PermissionInfo, ByVal roleid As Integer, ByVal roleName As String, ByVal allowAccess As Boolean)

        Dim hasPermission As Boolean = False
        Dim newSimplePermissions As Permissions.SimplePermissionCollection
        Dim index As Integer
        Dim objPermission As Permissions.SimplePermissionInfo
        Dim permissionID As Integer = permission.PermissionID
        newSimplePermissions = New Permissions.SimplePermissionCollection

        For Each objPermission In SimplePermissions
            If objPermission.PermissionId = permissionID And objPermission.RoleID = roleid Then
                ' hasPermission becomes True on the first match, so any duplicate entries for the
                ' same pair are discarded even when access is allowed.
                If allowAccess And Not hasPermission Then
                    newSimplePermissions.Add(objPermission)
                End If
                hasPermission = True
            Else
                newSimplePermissions.Add(objPermission)
            End If
        Next

        'Assign the Permission to the Simple Permission List
        SimplePermissions = newSimplePermissions

        ' A pair with no existing entry is added only when access is granted. A denial is
        ' represented by the entry's absence.
        If Not hasPermission And allowAccess Then
            'Create a new Permission
            objPermission = New Permissions.SimplePermissionInfo
            objPermission.PermissionId = permissionID
            objPermission.PermissionKey = permission.PermissionKey
            objPermission.RoleName = roleName
            objPermission.RoleID = roleid
            objPermission.AllowAccess = allowAccess
            ' save it
            SimplePermissions.Add(objPermission)
        End If

    End Sub
    ''' <summary>
    ''' Returns Nothing, so this grid provides no user list.
    ''' </summary>
    Protected Overrides Function GetUsers() As ArrayList
        Return Nothing

    End Function

    Public Overrides Sub GenerateDataGrid()

    End Sub

End Class

End Namespace

#End Region
