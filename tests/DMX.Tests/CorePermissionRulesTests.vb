Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Security
Imports Xunit

Public Class CorePermissionRulesTests

    <Fact>
    Public Sub AHigherPermissionIncludesTheLowerOnes()
        Assert.True(Globals.MatchPermission("ADMIN", "view"))
        Assert.True(Globals.MatchPermission("EDITANDAPPROVE", "Edit"))
        Assert.True(Globals.MatchPermission("EDITANDAPPROVE", "approve"))
        Assert.False(Globals.MatchPermission("EDIT", "approve"))
        Assert.False(Globals.MatchPermission("VIEW", "editor"))
        Assert.False(Globals.MatchPermission("ADMIN", "unknown"))
        Assert.Equal("True", Globals.ShowOrHideButton("edit", "APPROVE", True))
        Assert.Equal("False", Globals.ShowOrHideButton("edit", "VIEW", True))
        Assert.Equal("False", Globals.ShowOrHideButton("true", "ADMIN", False))
    End Sub

    ' An anonymous visitor's role filter, as the extensions table's CanExecute column (ExtensionController),
    ' lets through what is given to Unauthenticated Users.
    <Fact>
    Public Sub TheAnonymousVisitorsRoleFilterMatchesUnauthenticatedUsers()
        Dim table As New DataTable
        table.Columns.Add("AccessRights", GetType(String))
        table.Columns.Add("CanExecute", GetType(Boolean), SecurityController.GetRoleFilter(0, -1, "AccessRights"))
        table.Rows.Add(";-3;")
        Assert.True(CBool(table.Rows(0)("CanExecute")))
    End Sub

    ' A permission set by its key is listed in Keys and Values, in the collection's fixed order.
    <Fact>
    Public Sub APermissionSetByItsKeyIsListedInItsPlace()
        Dim permissions As New Permissions.PermissionCollection
        permissions.Add("EDIT", New Permissions.PermissionInfo)
        Assert.Equal({"EDIT"}, permissions.Keys.ToArray())
        Dim view As New Permissions.PermissionInfo
        permissions("VIEW") = view
        Assert.Equal({"VIEW", "EDIT"}, permissions.Keys.ToArray())
        Assert.Same(view, permissions.Values.First())
    End Sub

End Class
