' String helpers used as extension calls: repetition, lenient integer parsing, path and casing
' cleanup, and character filtering. Each function returns a new string; ParseOut alone writes its
' result through a ByRef argument and keeps the old value when parsing fails.
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Common

Public Module StringExtensions

    <Extension()> _
     Public Function Repeat(ByVal charToRepeat As Char, count As Integer) As String
        Return New String(charToRepeat, count)
    End Function


    <Extension()> _
     Public Function Repeat(ByVal stringToRepeat As String, count As Integer) As String
        ' Capacity is preset to the final length, so "ab" repeated 3 times reserves 6; a negative
        ' count throws here.
        Dim sb = New StringBuilder(count * stringToRepeat.Length)
        For i As Integer = 0 To count - 1
            sb.Append(stringToRepeat)
        Next
        Return sb.ToString()
    End Function

    <Extension()> _
     Public Sub ParseOut(ByVal input As String, ByRef var As Integer)
        input = input.Trim
        ' IsNumeric also passes "1.5" or values beyond the Integer range, which Integer.Parse then
        ' rejects; the catch leaves var unchanged.
        If IsNumeric(input) Then
            Try
                var = Integer.Parse(input)
            Catch ex As Exception

            End Try
        End If
    End Sub

    <Extension()> _
     Public Function StringOrEmpty(ByVal input As String) As String
        Return If(String.IsNullOrEmpty(input), "", input)
    End Function


    <Extension()> _
     Public Function PathNormalize(ByVal dirtyPath As String) As String

        Return dirtyPath.Replace("\", "/").Trim("/"c)
    End Function

    <Extension()> _
     Public Function CamelCaseToSeparated(ByVal input As String) As String
        Dim pattern As String = "(\B[A-Z])"
        ' \B matches a capital preceded by a letter, digit or underscore: "MyFieldName" gives "My
        ' Field Name" and "XMLFile" gives "X M L File".
        Return Regex.Replace(input, pattern, " $1")
    End Function

    <Extension()> _
     Public Function RemoveDiacritics(ByVal input As String) As String
        ' FormD splits "é" into "e" plus a combining mark, which the loop drops, so "café" becomes
        ' "cafe".
        Dim normalized As String = input.Normalize(NormalizationForm.FormD)
        Dim sb As New StringBuilder
        For i As Integer = 0 To normalized.Length - 1
            If Not CharUnicodeInfo.GetUnicodeCategory(normalized(i)) = UnicodeCategory.NonSpacingMark Then
                sb.Append(normalized(i))
            End If
        Next
        Return sb.ToString().Normalize(NormalizationForm.FormC)
    End Function

    <Extension()>
    Public Function ToIso_8859_1(ByVal input As String) As String
        Return Encoding.GetEncoding("ISO-8859-1").GetString(Encoding.Convert(Encoding.Unicode, Encoding.GetEncoding("ISO-8859-1"), Encoding.Unicode.GetBytes(input)))
    End Function

    <Extension()> _
    Function RemoveControlChars(ByVal input As String) As String

        'best method to handle high ascii characters in downloaded files.
        Dim sb As New StringBuilder()
        For Each c As Char In input
            ' Drops every character with code 0 to 31, including tab, CR and LF, and keeps
            ' everything above.
            If AscW(c) > 31 Then
                sb.Append(c)
            End If
        Next
        Return sb.ToString()

    End Function

End Module

End Namespace
