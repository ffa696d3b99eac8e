Imports System.Runtime.CompilerServices

Namespace Common

Public Module Extensions

    ''' <summary>
    ''' Formats a date if it is not 1/1/0001, otherwise; returns and empty string.
    ''' </summary>
    ''' <param name="input">Nullable date value.</param>
    ''' <param name="format">If 1/1/0001, returns string.empty unlike CDate(from nullable).ToString(format) which returns 12:00 AM on 01/01/0001  in the "d" format")</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function ToString(input As [Nullable](Of DateTime), format As String) As String
        ' Both a missing value and Date.MinValue give an empty string, never Nothing.
        If Not input.HasValue Then
            Return ""
        ElseIf input = Date.MinValue Then
            Return ""
        End If


        ' The format is applied with the current culture, so "d" gives a culture-specific short
        ' date.
        Return input.Value.ToString(format)


    End Function


End Module

End Namespace
