Imports System.IO
Imports System.Text.RegularExpressions
Imports DotNetNuke.Common.Utilities
Imports Microsoft.ApplicationBlocks.Data
Imports Xunit

''' <summary>
''' The data provider calls its stored procedures by name with positional values: every name it calls
''' must exist in the PostgreSQL schema as a function taking that many arguments.
''' </summary>
Public Class DatabaseSchemaTests

    <Fact>
    Public Sub EveryProcedureTheDataProviderCallsHasAFunctionWithItsArgumentCount()
        Dim calls = ProcedureCalls()
        ' The lower bound guards against the patterns reading too little of the source, which
        ' would let the check below pass on almost nothing.
        Assert.True(calls.Count > 200, "calls read: " & calls.Count)

        Dim functions As New HashSet(Of String)
        ' pg_proc lists the functions of the schema dbo with pronargs, their argument count,
        ' giving keys in the same "name/count" form as the calls.
        Using dr = SqlHelper.ExecuteReader(Config.GetConnectionString(), CommandType.Text,
            "SELECT p.proname, p.pronargs FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace WHERE n.nspname = 'dbo'")
            While dr.Read()
                functions.Add(CStr(dr(0)) & "/" & CInt(dr(1)))
            End While
        End Using

        ' PostgreSQL keeps unquoted names in lower case, so each call is lowered before the
        ' lookup; Distinct reports each missing name once.
        Dim missing = calls.Where(Function(c) Not functions.Contains(c.ToLowerInvariant())).Distinct().ToList()
        Assert.True(missing.Count = 0, "no function for: " & String.Join(", ", missing))
    End Sub

    ' "DMX_GetEntry/2" for every SqlHelper call (and the one raw SqlCommand) in SqlDataProvider.vb.
    Private Shared Function ProcedureCalls() As List(Of String)
        Dim source = File.ReadAllText(Path.Combine(HostSite.RepositoryRoot(), "Welnovel.DNN.Modules.DMX.Core", "src", "Data", "SqlDataProvider.vb"))
        Dim result As New List(Of String)
        For Each m As Match In Regex.Matches(source, "SqlHelper\.Execute\w+\([^,]+,\s*DatabaseOwner & ObjectQualifier & ""(\w+)""([^\r\n]*)")
            Dim rest = m.Groups(2).Value.Trim()
            ' Either the values come in a New Object() array, or they follow the name directly, up
            ' to the line's last closing parenthesis.
            Dim values = Regex.Match(rest, "^,\s*New Object\(\)\s*\{(.*)\}\)")
            Dim count As Integer = 0
            If values.Success Then
                count = TopLevelItems(values.Groups(1).Value)
            ElseIf rest.StartsWith(",") Then
                ' For the rest ", a, b)" this takes " a, b" and counts 2; a call with nothing
                ' after the name counts 0.
                count = TopLevelItems(rest.Substring(1, rest.LastIndexOf(")"c) - 1))
            End If
            result.Add(m.Groups(1).Value & "/" & count)
        Next
        ' Singleline lets the lazy match span lines up to the first ExecuteNonQuery after the
        ' name; each AddWithValue in between is one argument.
        For Each m As Match In Regex.Matches(source, "SqlCommand\(DatabaseOwner & ObjectQualifier & ""(\w+)""(.*?)ExecuteNonQuery", RegexOptions.Singleline)
            result.Add(m.Groups(1).Value & "/" & Regex.Matches(m.Groups(2).Value, "Parameters\.AddWithValue").Count)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Counts items separated by commas outside quotes and brackets: a, F(b, c), "x,y" gives 3, and
    ''' a blank list gives 0.
    ''' </summary>
    Private Shared Function TopLevelItems(list As String) As Integer
        If list.Trim() = "" Then Return 0
        Dim depth = 0, count = 1, quoted = False
        For Each c As Char In list
            If c = """"c Then quoted = Not quoted
            If quoted Then Continue For
            If c = "("c OrElse c = "{"c Then depth += 1
            If c = ")"c OrElse c = "}"c Then depth -= 1
            If c = ","c AndAlso depth = 0 Then count += 1
        Next
        Return count
    End Function

End Class
