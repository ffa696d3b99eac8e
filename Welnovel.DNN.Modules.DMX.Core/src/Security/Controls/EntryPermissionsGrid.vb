' Extends the DotNetNuke permissions grid so it edits the permission rows of a single entry, held
' in an EntryPermissionCollection. On first load the rows come from EntryPermissionController for
' the portal and EntryID. On postback they are rebuilt from view state, where SaveViewState
' flattens each row into a '|' separated key and joins the keys with '##'. The overridden Get
' functions answer the base grid's calls about which cells are checked and enabled by searching
' that collection, and the UpdatePermission and AddPermission overrides write grid changes back
' into it. CreateChildControls adds optional Unify, admin-only and approve checkboxes whose state
' the read-only properties expose.
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Entities.Entries.EntriesController
Imports DotNetNuke.Common.Lists
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Security
Imports DotNetNuke.Security.Permissions.Controls
Imports DotNetNuke.Security.Roles
Imports DotNetNuke.Services.Localization
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web.UI.WebControls

#Region " Namespaces "


#End Region


Namespace Security.Controls

    ''' ----------------------------------------------------------------------------- 
    ''' <summary>
    ''' The EntryPermissionsGrid control provides a simple way to manage a Entry's
    ''' permissions
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
Public Class EntryPermissionsGrid
        Inherits PermissionsGrid

#Region " Private Members "

        ''' <summary>
        ''' Stays -1 until a caller assigns EntryID; CreateChildControls treats values below 1 as
        ''' having no stored entry, and shows the Unify option only for values above 0.
        ''' </summary>
        Private _EntryID As Integer = -1
        ''' <summary>
        ''' Working set of permission rows for the entry; every lookup, update and the view state
        ''' key list read or write this collection, and GetEntryPermissions or LoadViewState replace
        ''' it wholesale.
        ''' </summary>
        Private _entryPermissions As EntryPermissionCollection
        ''' <summary>
        ''' Compared with the column argument of GetEnabled and GetPermission to recognise the view
        ''' column; GetPermissions fixes it at 0.
        ''' </summary>
        Private _ViewColumnIndex As Integer
        Private _UserIsAdmin As Boolean = False
        Private _CanApprove As Boolean = False
        Private _CurrentUserId As Integer = -1
        Private _EntryType As String
        Private _InheritViewPermissionsFromParent As Boolean = False
        Private _TabId As Integer = -1
        ''' <summary>
        ''' Passed through to PermissionsController.GetPermissionsForEntrytype when the permission
        ''' columns are fetched.
        ''' </summary>
        Private _HasEnabledPermissions As Boolean = False

#End Region

#Region " Private Methods "

#End Region

#Region " Protected Methods "

#End Region

#Region " Public Properties "

#Region "Permission Settings"

        ''' <summary>
        ''' Only when True, and EntryType starts with "Collection", does CreateChildControls add the
        ''' chkPermissionsOnlyByAdmin checkbox.
        ''' </summary>
        Public Property UserIsAdmin() As Boolean
            Get
                Return _UserIsAdmin
            End Get
            Set(ByVal Value As Boolean)
                _UserIsAdmin = Value
            End Set
        End Property

        ''' <summary>
        ''' When True, CreateChildControls adds the chkApprove checkbox, provided the collection
        ''' holds an APPROVE permission key.
        ''' </summary>
        Public Property CanApprove() As Boolean
            Get
                Return _CanApprove
            End Get
            Set(ByVal Value As Boolean)
                _CanApprove = Value
            End Set
        End Property

        Public Property CurrentUserId() As Integer
            Get
                Return _CurrentUserId
            End Get
            Set(ByVal Value As Integer)
                _CurrentUserId = Value
            End Set
        End Property

        ''' <summary>
        ''' Selects which permissions GetPermissions requests and, through its "Collection" prefix,
        ''' which extra checkboxes appear; CreateChildControls calls StartsWith on it, so it has to
        ''' be assigned before child controls are built.
        ''' </summary>
        Public Property EntryType() As String
            Get
                Return _EntryType
            End Get
            Set(ByVal Value As String)
                _EntryType = Value
            End Set
        End Property

        ''' <summary>
        ''' When True, cells in the view column are disabled for both roles and users, and user
        ''' cells in that column read as unchecked.
        ''' </summary>
        Public Property InheritViewPermissionsFromParent() As Boolean
            Get
                Return _InheritViewPermissionsFromParent
            End Get
            Set(ByVal Value As Boolean)
                _InheritViewPermissionsFromParent = Value
            End Set
        End Property

        Public Property TabId() As Integer
            Get
                Return _TabId
            End Get
            Set(ByVal Value As Integer)
                _TabId = Value
            End Set
        End Property

        Public Property HasEnabledPermissions() As Boolean
            Get
                Return _HasEnabledPermissions
            End Get
            Set(ByVal Value As Boolean)
                _HasEnabledPermissions = Value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Setting the ID outside a postback loads the stored rows at once. On a postback
        ''' LoadViewState sets it too, and the rows then come from view state instead of the
        ''' database. Page is read here, so the control must already sit in a page when EntryID is
        ''' assigned.
        ''' </summary>
        Public Property EntryID() As Integer
            Get
                Return _EntryID
            End Get
            Set(ByVal Value As Integer)
                _EntryID = Value
                If Not Page.IsPostBack Then
                    GetEntryPermissions()
                End If
            End Set
        End Property
        ''' <summary>
        ''' The getter first calls the base UpdatePermissions so the returned collection reflects
        ''' the checkboxes currently in the grid; the setter stores the given collection without
        ''' syncing.
        ''' </summary>
        Public Property Permissions() As EntryPermissionCollection
            Get
                'Match the UI with the permissions collection
                UpdatePermissions()
                Return _entryPermissions
            End Get
            Set(ByVal Value As EntryPermissionCollection)
                _entryPermissions = Value
            End Set
        End Property

        ''' <summary>
        ''' Reads chkUnify, which exists only when CreateChildControls added it; a missing control
        ''' or one that isn't a CheckBox yields False rather than an error.
        ''' </summary>
        Public ReadOnly Property Unify() As Boolean
            Get
                Dim c As Control = FindControl("chkUnify")
                If c Is Nothing Then
                    Return False
                Else
                    Try
                        Return CType(c, CheckBox).Checked
                    Catch ex As Exception
                        Return False
                    End Try
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same pattern for chkPermissionsOnlyByAdmin; the result is also False when UserIsAdmin is
        ''' False or EntryType lacks the "Collection" prefix, because the box is then never created.
        ''' </summary>
        Public ReadOnly Property PermissionsOnlyByAdmin() As Boolean
            Get
                Dim c As Control = FindControl("chkPermissionsOnlyByAdmin")
                If c Is Nothing Then
                    Return False
                Else
                    Try
                        Return CType(c, CheckBox).Checked
                    Catch ex As Exception
                        Return False
                    End Try
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same pattern for chkApprove, which exists only when CanApprove is True and an APPROVE
        ''' permission is present.
        ''' </summary>
        Public ReadOnly Property ApproveEntry() As Boolean
            Get
                Dim c As Control = FindControl("chkApprove")
                If c Is Nothing Then
                    Return False
                Else
                    Try
                        Return CType(c, CheckBox).Checked
                    Catch ex As Exception
                        Return False
                    End Try
                End If
            End Get
        End Property

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Replaces the working collection with the stored rows for this portal and EntryID; any
        ''' unsaved edits held in _entryPermissions are discarded.
        ''' </summary>
        Private Sub GetEntryPermissions()
            _entryPermissions = EntryPermissionController.GetEntryPermissionsCollection(PortalId, EntryID)
        End Sub

        ''' <summary>
        ''' Rebuilds one row from a key split on '|': index 0 is the allow flag, 1 the permission
        ''' ID, 3 the role name, 4 the role ID, 5 the user ID and 6 the display name; index 2 is not
        ''' read. Addon, key, portal and resource file are copied from the PermissionInfo found by
        ''' ID. The row takes the current EntryID, so LoadViewState must set EntryID before calling
        ''' this.
        ''' </summary>
        Private Sub ParsePermissionKeys(ByVal Settings As String(), ByVal arrPermisions As ArrayList)
            Dim objEntryPermission As EntryPermissionInfo = New EntryPermissionInfo
            Dim objPermission As PermissionInfo = PermissionsController.GetPermission(Convert.ToInt32(Settings(1)))
            objEntryPermission.Addon = objPermission.Addon
            objEntryPermission.PermissionId = objPermission.PermissionId
            objEntryPermission.PermissionKey = objPermission.PermissionKey
            objEntryPermission.PortalId = objPermission.PortalId
            objEntryPermission.ResourceFile = objPermission.ResourceFile
            objEntryPermission.RoleId = Convert.ToInt32(Settings(4))
            objEntryPermission.RoleName = Settings(3)
            objEntryPermission.AllowAccess = CType(Settings(0), Boolean)
            objEntryPermission.UserId = Convert.ToInt32(Settings(5))
            objEntryPermission.DisplayName = Settings(6)
            objEntryPermission.EntryId = Me.EntryID

            arrPermisions.Add(objEntryPermission)
        End Sub
        ''' <summary>
        ''' Linear search returning the first row with the given permission and role, or Nothing
        ''' when no row matches.
        ''' </summary>
        Private Function EntryHasRolePermission(ByVal permissionID As Integer, ByVal roleid As Integer) As EntryPermissionInfo
            Dim permission As EntryPermissionInfo
            Dim IsPermission As EntryPermissionInfo = Nothing

            For i As Integer = 0 To _entryPermissions.Count - 1
                permission = _entryPermissions(i)
                If permissionID = permission.PermissionId And permission.RoleId = roleid Then
                    IsPermission = permission
                    Exit For
                End If
            Next

            Return IsPermission
        End Function

        ''' <summary>
        ''' Same search keyed on user ID; role rows created by UpdatePermission carry
        ''' glbUserNothing, so a real user ID won't match them.
        ''' </summary>
        Private Function EntryHasUserPermission(ByVal permissionID As Integer, ByVal userid As Integer) As EntryPermissionInfo
            Dim permission As EntryPermissionInfo
            Dim hasPermission As EntryPermissionInfo = Nothing

            For i As Integer = 0 To _entryPermissions.Count - 1
                permission = _entryPermissions(i)
                If permissionID = permission.PermissionId And permission.UserId = userid Then
                    hasPermission = permission
                    Exit For
                End If
            Next

            Return hasPermission
        End Function

#End Region

#Region "Protected Methods"
        ''' <summary>
        ''' Decides whether a role's cell is editable. The view column is locked while inheriting
        ''' from the parent, and the Administrator role's VIEW, EDIT and ADD cells are locked;
        ''' otherwise the permission's own IsAllowedToEdit decides. Example: Administrator with EDIT
        ''' gives False even if IsAllowedToEdit is True.
        ''' </summary>
        Protected Overrides Function GetEnabled(ByVal objPerm As PermissionInfo, ByVal role As RoleInfo, ByVal column As Integer) As Boolean
            'Check about inheriting view permissions from a parent page/tab
            If InheritViewPermissionsFromParent And column = _ViewColumnIndex Then
                Return False
                'Check if it is Administrator role ( which has Full Control )
            ElseIf role.RoleID = AdministratorRoleId And (objPerm.PermissionKey = DefaultPermissionTypes.VIEW Or objPerm.PermissionKey = DefaultPermissionTypes.EDIT Or objPerm.PermissionKey = DefaultPermissionTypes.ADD) Then
                Return False
            End If
            Return objPerm.IsAllowedToEdit
        End Function
        ''' <summary>
        ''' User cells skip the Administrator rule and apply only the inherited view lock before
        ''' IsAllowedToEdit.
        ''' </summary>
        Protected Overrides Function GetEnabled(ByVal objPerm As PermissionInfo, ByVal user As UserInfo, ByVal column As Integer) As Boolean
            'Check about inheriting view permissions from a parent page/tab
            If InheritViewPermissionsFromParent And column = _ViewColumnIndex Then
                Return False
            End If
            Return objPerm.IsAllowedToEdit
        End Function

        ''' <summary>
        ''' A cell is checked only when a matching row exists with AllowAccess True; no row means
        ''' unchecked. Unlike the user overload, the inherit flag isn't consulted here, so a role's
        ''' stored view grant still shows.
        ''' </summary>
        Protected Overrides Function GetPermission(ByVal objPerm As PermissionInfo, ByVal role As RoleInfo, ByVal column As Integer) As Boolean
            Dim permission As EntryPermissionInfo = EntryHasRolePermission(objPerm.PermissionId, role.RoleID)
            If Not permission Is Nothing Then
                Return permission.AllowAccess
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns False for the view column while inheriting, before looking up the user's row.
        ''' </summary>
        Protected Overrides Function GetPermission(ByVal objPerm As PermissionInfo, ByVal user As UserInfo, ByVal column As Integer) As Boolean
            'Check about inheriting view permissions from a parent page/tab
            If InheritViewPermissionsFromParent And column = _ViewColumnIndex Then
                Return False
            End If
            Dim permission As EntryPermissionInfo = EntryHasUserPermission(objPerm.PermissionId, user.UserID)
            If Not permission Is Nothing Then
                Return permission.AllowAccess
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Supplies the grid's permission columns for the current portal, user and EntryType, and
        ''' sets the view column index to the first column.
        ''' </summary>
        Protected Overrides Function GetPermissions() As PermissionCollection
            Dim permissions As PermissionCollection = PermissionsController.GetPermissionsForEntrytype(PortalId, CurrentUserId, EntryType, HasEnabledPermissions)

            'Store the viewColumnIndex
            _ViewColumnIndex = 0

            Return permissions
        End Function

        ''' <summary>
        ''' Derives the grid's user rows from the collection. Rows with glbUserNothing are role
        ''' grants and are skipped, and the inner loop sets addUser when the ID is already listed,
        ''' so each user is added once. Example: rows for user 7 on VIEW and EDIT plus one role row
        ''' yield a single UserInfo for user 7.
        ''' </summary>
        Protected Overrides Function GetUsers() As ArrayList
            Dim EntryUsers As ArrayList = New ArrayList
            For Each perm As EntryPermissionInfo In _entryPermissions
                If perm.UserId <> Common.Globals.glbUserNothing Then
                    Dim addUser As Boolean = False

                    For Each entryUser As UserInfo In EntryUsers
                        If perm.UserId = entryUser.UserID Then
                            addUser = True
                        End If
                    Next

                    If Not addUser = True Then
                        Dim user As UserInfo = New UserInfo
                        user.UserID = perm.UserId
                        user.Username = perm.Username
                        user.DisplayName = perm.DisplayName
                        EntryUsers.Add(user)
                    End If
                End If
            Next
            Return EntryUsers
        End Function

        ''' <summary>
        ''' Restores the six slots written by SaveViewState by the same indices; each slot is
        ''' applied only when present.
        ''' </summary>
        Protected Overrides Sub LoadViewState(ByVal savedState As System.Object)
            If savedState IsNot Nothing Then
                Dim myState As Object() = CType(savedState, Object())

                If (myState(0) IsNot Nothing) Then
                    MyBase.LoadViewState(myState(0))
                End If
                If (myState(1) IsNot Nothing) Then
                    ' Setting EntryID here runs its setter during a postback, so no database load
                    ' happens, and the ID is in place before ParsePermissionKeys stamps it on each
                    ' rebuilt row.
                    EntryID = CType(myState(1), Integer)
                End If
                If (myState(2) IsNot Nothing) Then
                    CurrentUserId = CType(myState(2), Integer)
                End If
                If (myState(3) IsNot Nothing) Then
                    EntryType = CType(myState(3), String)
                End If
                If (myState(4) IsNot Nothing) Then
                    InheritViewPermissionsFromParent = CType(myState(4), Boolean)
                End If
                If (myState(5) IsNot Nothing) Then
                    Dim arrPermissions As ArrayList = New ArrayList
                    Dim PermissionKeys As String = CType(myState(5), String)

                    ' An empty key string gives an empty collection rather than keeping the
                    ' previous one. Example: "a##b" splits into two keys and yields two rows.
                    If PermissionKeys <> "" Then
                        For Each strPermission As String In Split(PermissionKeys, "##")
                            Dim Settings As String() = Split(strPermission, "|")
                            ParsePermissionKeys(Settings, arrPermissions)
                        Next
                    End If
                    _entryPermissions = New EntryPermissionCollection(arrPermissions)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Syncs the grid's checkboxes into the collection first, so the saved keys reflect the
        ''' user's latest clicks.
        ''' </summary>
        Protected Overrides Function SaveViewState() As Object
            UpdatePermissions()

            ' Six slots, indices 0 to 5: base state, EntryID, CurrentUserId, EntryType, the
            ' inherit flag and the joined permission keys.
            Dim allStates(5) As Object
            ' Save the base controls view state
            allStates(0) = MyBase.SaveViewState()

            allStates(1) = EntryID
            allStates(2) = CurrentUserId
            allStates(3) = EntryType
            allStates(4) = InheritViewPermissionsFromParent

            ' Serialize the permissions into a list of keys separated by '##'
            Dim colKeys As New System.Text.StringBuilder
            ' first turns True after the first key, so '##' goes only between keys; three rows
            ' produce "k1##k2##k3".
            Dim first As Boolean = False
            For Each objEntityPermission As EntryPermissionInfo In _entryPermissions

                If first Then
                    colKeys.Append("##")
                Else
                    first = True
                End If

                ' Each row is flattened by the base BuildKey; ParsePermissionKeys reverses this
                ' when view state is loaded.
                colKeys.Append(BuildKey(objEntityPermission.AllowAccess, objEntityPermission.PermissionId, -1, objEntityPermission.RoleId, objEntityPermission.RoleName, objEntityPermission.UserId, objEntityPermission.DisplayName))

            Next
            ' Always a string, possibly empty, so LoadViewState rebuilds the collection on every
            ' postback.
            allStates(5) = colKeys.ToString()

            Return allStates
        End Function

        ''' <summary>
        ''' Records a role cell change: the first row matching permission and role gets the new
        ''' flag, and when none matches a row is added only for a grant. Example: unchecking a cell
        ''' that has no row adds nothing, since a missing row already reads as unchecked in
        ''' GetPermission.
        ''' </summary>
        Protected Overrides Sub UpdatePermission(ByVal permission As PermissionInfo, ByVal roleId As Integer, ByVal roleName As String, ByVal allowAccess As Boolean)
            Dim found As Boolean = False
            Dim objEntryPermission As EntryPermissionInfo
            Dim permissionID As Integer = permission.PermissionId
            For Each objEntryPermission In _entryPermissions
                If objEntryPermission.PermissionId = permissionID And objEntryPermission.RoleId = roleId Then
                    objEntryPermission.AllowAccess = allowAccess
                    found = True
                    Exit For
                End If
            Next

            If Not found And allowAccess Then
                objEntryPermission = New EntryPermissionInfo
                objEntryPermission.Addon = permission.Addon
                objEntryPermission.PermissionId = permission.PermissionId
                objEntryPermission.PermissionKey = permission.PermissionKey
                objEntryPermission.PortalId = permission.PortalId
                objEntryPermission.ResourceFile = permission.ResourceFile
                objEntryPermission.EntryId = Me.EntryID
                objEntryPermission.RoleId = roleId
                objEntryPermission.RoleName = roleName
                objEntryPermission.AllowAccess = allowAccess
                ' Marks the row as a role grant so GetUsers and the user lookups pass over it.
                objEntryPermission.UserId = Common.Globals.glbUserNothing
                objEntryPermission.DisplayName = Null.NullString
                _entryPermissions.Add(objEntryPermission)
            End If
        End Sub

        ''' <summary>
        ''' User counterpart, matching on permission and user ID and adding a user row only for a
        ''' grant.
        ''' </summary>
        Protected Overrides Sub UpdatePermission(ByVal permission As PermissionInfo, ByVal displayName As String, ByVal userId As Integer, ByVal allowAccess As Boolean)
            Dim found As Boolean = False
            Dim objEntryPermission As EntryPermissionInfo
            Dim permissionID As Integer = permission.PermissionId
            For Each objEntryPermission In _entryPermissions
                If objEntryPermission.PermissionId = permissionID And objEntryPermission.UserId = userId Then
                    objEntryPermission.AllowAccess = allowAccess
                    found = True
                    Exit For
                End If
            Next

            If Not found And allowAccess Then
                objEntryPermission = New EntryPermissionInfo
                objEntryPermission.PermissionId = permission.PermissionId
                objEntryPermission.PermissionKey = permission.PermissionKey
                objEntryPermission.PortalId = permission.PortalId
                objEntryPermission.ResourceFile = permission.ResourceFile
                objEntryPermission.EntryId = Me.EntryID
                ' glbRoleNothing keeps this user row from matching role lookups.
                objEntryPermission.RoleId = Common.Globals.glbRoleNothing
                objEntryPermission.RoleName = Null.NullString
                objEntryPermission.AllowAccess = allowAccess
                objEntryPermission.UserId = userId
                objEntryPermission.DisplayName = displayName
                _entryPermissions.Add(objEntryPermission)
            End If
        End Sub

        ''' <summary>
        ''' Adds a newly chosen user to the grid. If any row already exists for that user nothing
        ''' changes; otherwise one row per available permission is created, with only VIEW granted.
        ''' Example: columns VIEW and EDIT give two rows, VIEW True and EDIT False. The denied rows
        ''' still count for GetUsers, so the user is listed even when no VIEW column exists.
        ''' </summary>
        Protected Overrides Sub AddPermission(ByVal permissions As PermissionCollection, ByVal user As UserInfo)
            Dim hasPermission As Boolean = False
            Dim objEntryPermission As EntryPermissionInfo
            Dim permission As PermissionInfo

            For Each objEntryPermission In _entryPermissions
                If (objEntryPermission.UserId = user.UserID) Then
                    hasPermission = True
                    Exit For
                End If
            Next

            If Not hasPermission Then
                For Each permission In permissions.Values
                    objEntryPermission = New EntryPermissionInfo
                    objEntryPermission.PermissionId = permission.PermissionId
                    objEntryPermission.PermissionKey = permission.PermissionKey
                    objEntryPermission.PortalId = permission.PortalId
                    objEntryPermission.ResourceFile = permission.ResourceFile
                    objEntryPermission.EntryId = Me.EntryID
                    objEntryPermission.RoleId = Common.Globals.glbRoleNothing
                    objEntryPermission.RoleName = Null.NullString

                    If permission.PermissionKey = DefaultPermissionTypes.VIEW Then
                        objEntryPermission.AllowAccess = True
                    Else
                        objEntryPermission.AllowAccess = False
                    End If

                    objEntryPermission.UserId = user.UserID
                    objEntryPermission.DisplayName = user.DisplayName
                    _entryPermissions.Add(objEntryPermission)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Builds the base grid, then appends up to three labelled checkboxes whose IDs the Unify,
        ''' PermissionsOnlyByAdmin and ApproveEntry properties look up.
        ''' </summary>
        Protected Overrides Sub CreateChildControls()
            MyBase.CreateChildControls()

            'Allow "UniQue" functionality ONLY if we have
            'A) a positive ContentItemId, and B) a ContentType that starts with "Collection"
            If EntryID > 0 AndAlso EntryType.StartsWith("Collection") Then
                Me.Controls.Add(New LiteralControl("<br />"))
                Dim label As New Label
                label.Text = Localization.GetString("Unify", ResourceFile)
                label.CssClass = "SubHead"
                Me.Controls.Add(label)
                Me.Controls.Add(New LiteralControl("&nbsp;&nbsp;"))
                Dim Uncheck As New CheckBox()
                Uncheck.ID = "chkUnify"
                Uncheck.Checked = False
                Me.Controls.Add(Uncheck)
            End If

            'Turn on PermissionsOnlyByAdmin Functionality Only For Admin
            'If use set PermissionsOnlyByAdmin Checked = True, then only admin can change permission,
            'if Checked = false, then any uses have right to edit permission
            If EntryType.StartsWith("Collection") AndAlso UserIsAdmin Then
                Me.Controls.Add(New LiteralControl("<br />"))
                Dim lblPermissionsOnlyByAdmin As New Label

                lblPermissionsOnlyByAdmin.Text = Localization.GetString("PermissionsOnlyByAdmin", ResourceFile)
                lblPermissionsOnlyByAdmin.CssClass = "SubHead"
                Me.Controls.Add(lblPermissionsOnlyByAdmin)
                Me.Controls.Add(New LiteralControl("&nbsp;&nbsp;"))
                Dim chkPermissionsOnlyByAdmin As New CheckBox()
                chkPermissionsOnlyByAdmin.ID = "chkPermissionsOnlyByAdmin"
                ' With no stored entry the box starts unchecked; otherwise it shows the saved flag
                ' read through GetEntry.
                If EntryID < 1 Then
                    chkPermissionsOnlyByAdmin.Checked = False
                Else
                    chkPermissionsOnlyByAdmin.Checked = GetEntry(PortalId, EntryID, "", False, False).PermissionsOnlyByAdmin
                End If
                Me.Controls.Add(chkPermissionsOnlyByAdmin)
            End If

            ' Reading Permissions here also calls UpdatePermissions, syncing the grid into the
            ' collection before the APPROVE key is checked.
            If CanApprove Then
                'only display the approve option when the approve permission is available
                If Not Permissions.ContainsPermissionKey(DefaultPermissionTypes.APPROVE) Then
                    ' Leaving here skips only the approve checkbox, as it is the last step of
                    ' control creation.
                    Return
                End If

                Me.Controls.Add(New LiteralControl("<br />"))
                Dim lblApprove As New Label
                lblApprove.Text = Localization.GetString("Approve", ResourceFile)
                lblApprove.CssClass = "SubHead"
                Me.Controls.Add(lblApprove)
                Me.Controls.Add(New LiteralControl("&nbsp;&nbsp;"))
                Dim chk As New CheckBox
                chk.ID = "chkApprove"
                ' Same rule as the admin-only box: new entries start unapproved, and existing ones
                ' show IsApproved from GetEntry.
                If EntryID < 1 Then
                    chk.Checked = False
                Else
                    chk.Checked = GetEntry(PortalId, EntryID, "", False, False).IsApproved
                End If
                Me.Controls.Add(chk)

            End If
        End Sub

#End Region

#Region " Public Methods "
        ''' <summary>
        ''' Overridden with no body, so calls to it do nothing in this grid.
        ''' </summary>
        Public Overrides Sub GenerateDataGrid()
        End Sub

#End Region

    End Class

End Namespace
