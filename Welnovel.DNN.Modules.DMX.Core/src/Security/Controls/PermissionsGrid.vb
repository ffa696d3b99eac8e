Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Security.Roles
Imports DotNetNuke.Services.Localization
Imports Welnovel.DNN.Modules.DMX.Security.Permissions

Namespace Security.Controls

    ''' <summary>
    ''' Grid of the module's permissions: one row per role of the portal (plus All Users and
    ''' Unauthenticated Users) and per user the subclass lists, one check box per permission. The
    ''' subclass says which boxes are checked and enabled, and UpdatePermissions hands it the
    ''' user's choices. A user is added to the grid by name.
    ''' </summary>
    Public MustInherit Class PermissionsGrid
        Inherits Control
        Implements INamingContainer

        ''' <summary>
        ''' A value of -1 means no portal has been set, and the PortalId getter then looks one up.
        ''' </summary>
        Private _portalId As Integer = -1
        ''' <summary>
        ''' Filled on first use by the Permissions property and kept for the life of the control, so
        ''' rows added through AddPermission stay in the same collection.
        ''' </summary>
        Private _permissions As PermissionCollection

        Public Property PortalId As Integer
            Get
                ' An explicitly set id of 0 or more wins over the current portal settings.
                If _portalId > -1 Then Return _portalId
                Dim ps As DotNetNuke.Entities.Portals.PortalSettings = Common.Globals.GetPortalSettings()
                ' Without current portal settings the grid works with -1.
                Return If(ps Is Nothing, -1, ps.PortalId)
            End Get
            Set(value As Integer)
                _portalId = value
            End Set
        End Property

        ''' <summary>
        ''' When left empty, Text skips localization and every caption uses its fallback.
        ''' </summary>
        Public Property ResourceFile As String = ""

        Public ReadOnly Property AdministratorRoleId As Integer
            Get
                ' Reads the portal info for PortalId on every access.
                Return Common.Globals.GetPortalInfo(PortalId).AdministratorRoleId
            End Get
        End Property

        ''' <summary>
        ''' Column is the zero-based position of the permission in Permissions.Values, the same
        ''' position used when the boxes are built and read back.
        ''' </summary>
        Protected MustOverride Function GetEnabled(ByVal objPerm As PermissionInfo, ByVal role As RoleInfo, ByVal column As Integer) As Boolean
        Protected MustOverride Function GetEnabled(ByVal objPerm As PermissionInfo, ByVal user As UserInfo, ByVal column As Integer) As Boolean
        Protected MustOverride Function GetPermission(ByVal objPerm As PermissionInfo, ByVal role As RoleInfo, ByVal column As Integer) As Boolean
        Protected MustOverride Function GetPermission(ByVal objPerm As PermissionInfo, ByVal user As UserInfo, ByVal column As Integer) As Boolean
        ''' <summary>
        ''' Called at most once per control instance, through the Permissions property.
        ''' </summary>
        Protected MustOverride Function GetPermissions() As PermissionCollection
        ''' <summary>The users with a row of their own (UserInfo items), or Nothing when the grid has no user rows.</summary>
        Protected MustOverride Function GetUsers() As ArrayList
        ''' <summary>
        ''' Receives each enabled role check box from UpdatePermissions, with its checked state as
        ''' allowAccess.
        ''' </summary>
        Protected MustOverride Sub UpdatePermission(ByVal permission As PermissionInfo, ByVal roleId As Integer, ByVal roleName As String, ByVal allowAccess As Boolean)
        Protected MustOverride Sub UpdatePermission(ByVal permission As PermissionInfo, ByVal displayName As String, ByVal userId As Integer, ByVal allowAccess As Boolean)
        ''' <summary>Gives a user added by name its row.</summary>
        Protected MustOverride Sub AddPermission(ByVal permissions As PermissionCollection, ByVal user As UserInfo)
        Public MustOverride Sub GenerateDataGrid()

        ''' <summary>One grant as view-state text: allowAccess|permissionId|objectPermissionId|roleName|roleId|userId|displayName.</summary>
        Protected Function BuildKey(ByVal allowAccess As Boolean, ByVal permissionId As Integer, ByVal objectPermissionId As Integer, ByVal roleId As Integer, ByVal roleName As String, ByVal userId As Integer, ByVal displayName As String) As String
            ' An objectPermissionId of -1 leaves its field empty, so BuildKey(True, 3, -1, 0,
            ' "Admins", -1, "") gives "True|3||Admins|0|-1|"; the fields follow the summary's
            ' order, not the parameter order.
            Return String.Join("|", allowAccess.ToString, permissionId.ToString, If(objectPermissionId = -1, "", objectPermissionId.ToString), roleName, roleId.ToString, userId.ToString, displayName)
        End Function

        Private ReadOnly Property Permissions As PermissionCollection
            Get
                ' Later calls reuse the same collection, so columns keep one order between
                ' building and reading the grid.
                If _permissions Is Nothing Then _permissions = GetPermissions()
                Return _permissions
            End Get
        End Property

        Private Function Roles() As List(Of RoleInfo)
            Dim list As New List(Of RoleInfo)
            ' The two built-in entries come first and are not taken from the role provider, so
            ' their rows appear even in a portal with no roles.
            list.Add(New RoleInfo() With {.RoleID = Integer.Parse(DotNetNuke.Common.Globals.glbRoleAllUsers), .RoleName = Text("AllUsers", "All Users"), .PortalID = PortalId})
            list.Add(New RoleInfo() With {.RoleID = Integer.Parse(DotNetNuke.Common.Globals.glbRoleUnauthUser), .RoleName = Text("UnauthenticatedUsers", "Unauthenticated Users"), .PortalID = PortalId})
            For Each role As RoleInfo In RoleProvider.Instance().GetRoles(PortalId)
                list.Add(role)
            Next
            Return list
        End Function

        Private Function Users() As List(Of UserInfo)
            Dim list As New List(Of UserInfo)
            ' GetUsers is called again on every use, so it must return the same users while the
            ' grid is built and read back, or the user check box ids will not match.
            Dim found As ArrayList = GetUsers()
            If found IsNot Nothing Then
                For Each user As UserInfo In found
                    list.Add(user)
                Next
            End If
            Return list
        End Function

        Private Function Text(ByVal key As String, ByVal fallback As String) As String
            ' A missing resource file or a key with no text both fall back, so Text("Add", "Add")
            ' gives "Add" when nothing is localized.
            Dim value As String = If(String.IsNullOrEmpty(ResourceFile), "", Localization.GetString(key, ResourceFile))
            Return If(String.IsNullOrEmpty(value), fallback, value)
        End Function

        Private Shared Function CheckBoxId(ByVal kind As String, ByVal id As Integer, ByVal column As Integer) As String
            ' A negative id becomes m plus its digits, since a minus sign cannot appear in a
            ' control id: CheckBoxId("r", -1, 2) gives "chkrm1_2".
            Return "chk" & kind & If(id < 0, "m" & (-id).ToString, id.ToString) & "_" & column.ToString
        End Function

        Protected Overrides Sub CreateChildControls()
            ' Clearing first lets a rebuild after AddUser start from an empty control tree.
            Controls.Clear()
            Dim table As New Table With {.CssClass = "dnnPermissionsGrid"}
            Dim header As New TableRow
            header.Cells.Add(New TableHeaderCell With {.Text = Text("Role", "Role")})
            For Each permission As PermissionInfo In Permissions.Values
                ' Header captions use the permission key plus ".Permission" as the resource key
                ' and the permission name as fallback, HTML-encoded before display.
                header.Cells.Add(New TableHeaderCell With {.Text = HttpUtility.HtmlEncode(Text(permission.PermissionKey & ".Permission", permission.PermissionName))})
            Next
            table.Rows.Add(header)
            For Each role As RoleInfo In Roles()
                ' NewRow calls the lambda for each column at once, so it sees this iteration's
                ' role; the id pattern here must match the one in UpdatePermissions.
                table.Rows.Add(NewRow(role.RoleName, Function(p, c) CreateCheckBox(CheckBoxId("r", role.RoleID, c), GetPermission(p, role, c), GetEnabled(p, role, c))))
            Next
            For Each user As UserInfo In Users()
                table.Rows.Add(NewRow(user.DisplayName, Function(p, c) CreateCheckBox(CheckBoxId("u", user.UserID, c), GetPermission(p, user, c), GetEnabled(p, user, c))))
            Next
            Controls.Add(table)
            ' The add-user area appears whenever GetUsers returns a list, even an empty one, and
            ' is left out when it returns Nothing.
            If GetUsers() IsNot Nothing Then
                Controls.Add(New LiteralControl("<div class=""dnnPermissionsGridAddUser"">" & HttpUtility.HtmlEncode(Text("User", "User")) & " "))
                Controls.Add(New TextBox With {.ID = "txtUser"})
                ' Not causing validation lets a user be added even when other validators on the
                ' page would fail.
                Dim cmdAdd As New LinkButton With {.ID = "cmdAddUser", .Text = Text("Add", "Add"), .CausesValidation = False}
                AddHandler cmdAdd.Click, AddressOf AddUser
                Controls.Add(cmdAdd)
                Controls.Add(New LiteralControl("</div>"))
            End If
        End Sub

        Private Function NewRow(ByVal name As String, ByVal cell As Func(Of PermissionInfo, Integer, CheckBox)) As TableRow
            Dim row As New TableRow
            row.Cells.Add(New TableCell With {.Text = HttpUtility.HtmlEncode(name)})
            ' Counts columns in the same order as the header loop, so each box lines up under its
            ' permission's heading.
            Dim column As Integer = 0
            For Each permission As PermissionInfo In Permissions.Values
                Dim c As New TableCell
                c.Controls.Add(cell(permission, column))
                row.Cells.Add(c)
                column += 1
            Next
            Return row
        End Function

        Private Shared Function CreateCheckBox(ByVal id As String, ByVal checked As Boolean, ByVal enabled As Boolean) As CheckBox
            Return New CheckBox With {.ID = id, .Checked = checked, .Enabled = enabled}
        End Function

        Private Sub AddUser(ByVal sender As Object, ByVal e As EventArgs)
            ' Pending check box changes are handed over first, since the rebuild below replaces
            ' the boxes.
            UpdatePermissions()
            Dim txtUser As TextBox = CType(FindControl("txtUser"), TextBox)
            ' A name that matches no user in the portal leaves the grid unchanged.
            Dim user As UserInfo = UserController.GetUserByName(PortalId, txtUser.Text.Trim)
            If user IsNot Nothing Then
                AddPermission(Permissions, user)
                ' Marks the children as stale, so they are rebuilt with the new user's row on the
                ' next EnsureChildControls.
                ChildControlsCreated = False
            End If
        End Sub

        ''' <summary>Hands the state of every enabled check box to UpdatePermission.</summary>
        Public Sub UpdatePermissions()
            ' Builds the boxes if needed, so FindControl can find them with their posted state.
            EnsureChildControls()
            For Each role As RoleInfo In Roles()
                Dim column As Integer = 0
                For Each permission As PermissionInfo In Permissions.Values
                    Dim chk As CheckBox = TryCast(FindControl(CheckBoxId("r", role.RoleID, column)), CheckBox)
                    ' Disabled boxes are skipped, so permissions the user may not change are never
                    ' handed to UpdatePermission.
                    If chk IsNot Nothing AndAlso chk.Enabled Then UpdatePermission(permission, role.RoleID, role.RoleName, chk.Checked)
                    column += 1
                Next
            Next
            For Each user As UserInfo In Users()
                Dim column As Integer = 0
                For Each permission As PermissionInfo In Permissions.Values
                    Dim chk As CheckBox = TryCast(FindControl(CheckBoxId("u", user.UserID, column)), CheckBox)
                    ' User rows pass the display name and user id in the reverse order of the role
                    ' overload's id and name.
                    If chk IsNot Nothing AndAlso chk.Enabled Then UpdatePermission(permission, user.DisplayName, user.UserID, chk.Checked)
                    column += 1
                Next
            Next
        End Sub

    End Class

End Namespace
