Imports Welnovel.DNN.Modules.DMX.Common
Imports Xunit

Public Class StringRulesTests

    <Fact>
    Public Sub PathNormalizeTurnsBackslashesIntoSlashesAndTrimsTheEnds()
        ' Backslashes become slashes, giving /a/b//c/; only the ends are trimmed, so the inner
        ' double slash stays.
        Assert.Equal("a/b//c", "\a\b\/c\".PathNormalize())
    End Sub

    <Fact>
    Public Sub ParseOutKeepsTheValueWhenTheInputIsNoInteger()
        Dim value As Integer = 7
        Call " 12 ".ParseOut(value)
        Assert.Equal(12, value)
        ' 1.5 is no integer, so 12 stays.
        Call "1.5".ParseOut(value)
        Assert.Equal(12, value)
    End Sub

End Class
