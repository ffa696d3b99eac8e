Imports Welnovel.DNN.Modules.DMX.Common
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

End Class
