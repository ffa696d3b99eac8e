' Turns a document file into plain text through the Windows IFilter COM interface loaded from
' query.dll. A private wrapper calls LoadIFilter and maps any failure to Nothing. IsParseable uses
' that wrapper only as a probe, while Extract initializes the filter, walks its chunks and joins
' the text of each text chunk into one string. Each path that obtains a filter releases the COM
' object before returning.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Lucene
 
Public Class IFilterConstants

Public Const PID_STG_DIRECTORY As UInteger = &H2
Public Const PID_STG_CLASSID As UInteger = &H3
Public Const PID_STG_STORAGETYPE As UInteger = &H4
Public Const PID_STG_VOLUME_ID As UInteger = &H5
Public Const PID_STG_PARENT_WORKID As UInteger = &H6
Public Const PID_STG_SECONDARYSTORE As UInteger = &H7
Public Const PID_STG_FILEINDEX As UInteger = &H8
Public Const PID_STG_LASTCHANGEUSN As UInteger = &H9
Public Const PID_STG_NAME As UInteger = &HA
Public Const PID_STG_PATH As UInteger = &HB
Public Const PID_STG_SIZE As UInteger = &HC
Public Const PID_STG_ATTRIBUTES As UInteger = &HD
Public Const PID_STG_WRITETIME As UInteger = &HE
Public Const PID_STG_CREATETIME As UInteger = &HF
Public Const PID_STG_ACCESSTIME As UInteger = &H10
Public Const PID_STG_CHANGETIME As UInteger = &H11
Public Const PID_STG_CONTENTS As UInteger = &H13
Public Const PID_STG_SHORTNAME As UInteger = &H14


Public Const FILTER_E_END_OF_CHUNKS As Long = &H80041700L
Public Const FILTER_E_NO_MORE_TEXT As Long = &H80041701L
Public Const FILTER_E_NO_MORE_VALUES As Long = &H80041702L
Public Const FILTER_E_NO_TEXT As Long = &H80041705L
Public Const FILTER_E_NO_VALUES As Long = &H80041706L

Public Const FILTER_S_LAST_TEXT As Long = &H41709
End Class

Public Class IFilterProcessor

    ''' <summary>
    ''' The filter comes back through the ByRef argument, and the Integer result is the HRESULT.
    ''' </summary>
    <DllImport("query.dll", EntryPoint:="LoadIFilter", CharSet:=CharSet.Unicode)> _
    Private Shared Function LoadIFilter(ByVal pwcsPath As String, <MarshalAs(UnmanagedType.IUnknown)> ByVal pUnkOuter As Object, ByRef ppIUnk As IFilter) As Integer
    End Function

    ''' <summary>
    ''' Passes Nothing as the outer unknown, so there is no aggregation, and turns every nonzero
    ''' HRESULT into Nothing.
    ''' </summary>
    Private Shared Function LoadIFilter(ByVal filename As String) As IFilter

        Dim unkOuter As Object = Nothing
        Dim filter As IFilter = Nothing
        Dim hResult As Int32 = LoadIFilter(filename, unkOuter, filter)

        If hResult = 0 Then
            Return filter
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' True only means a filter loads for this path; it is released at once without reading any
    ''' text.
    ''' </summary>
    Public Shared Function IsParseable(ByVal filename As String) As Boolean
        Dim filter As IFilter = LoadIFilter(filename)
        If filter Is Nothing Then
            Return False
        End If
        Marshal.ReleaseComObject(filter)
        Return True
    End Function

    ''' <summary>
    ''' Returns an empty string when no filter loads; an Init failure throws, but the Finally block
    ''' still releases the filter.
    ''' </summary>
    Public Shared Function Extract(ByVal path As String) As String
        Dim FileContents As New StringBuilder()
        Dim Filter As IFilter = Nothing

        Try
            Filter = LoadIFilter(path)

            If Filter Is Nothing Then
                Return String.Empty
            End If
            Dim hr As UInteger = 0
            Const flags As IFILTER_INIT = IFILTER_INIT.CANON_PARAGRAPHS Or IFILTER_INIT.HARD_LINE_BREAKS Or IFILTER_INIT.CANON_HYPHENS Or IFILTER_INIT.CANON_SPACES Or IFILTER_INIT.APPLY_INDEX_ATTRIBUTES Or IFILTER_INIT.APPLY_CRAWL_ATTRIBUTES Or IFILTER_INIT.APPLY_OTHER_ATTRIBUTES Or IFILTER_INIT.SEARCH_LINKS Or IFILTER_INIT.FILTER_OWNED_VALUE_OK
            If Filter.Init(flags, 0, Nothing, hr) <> 0 Then
                Throw New Exception("Problem initializing an IFilter for:" & ControlChars.Lf & path & " " & ControlChars.Lf & ControlChars.Lf)
            End If
            Dim stat As New STAT_CHUNK()
            ' Stops at the first GetChunk result other than S_OK, whether that is the end of the
            ' chunks or an error.
            While Filter.GetChunk(stat) = IFilterReturnCodes.S_OK
                If stat.flags = CHUNKSTATE.CHUNK_TEXT Then
                    Dim Scode As IFilterReturnCodes = IFilterReturnCodes.S_OK
                    ' Text returned with a non-OK code is appended before the loop test ends the
                    ' chunk, so a last piece reported with a last-text code is kept.
                    While Scode = IFilterReturnCodes.S_OK
                        ' In-out count of at most 65536 characters, replaced by the number
                        ' written; it is reset on each pass because the call overwrites it.
                        Dim charCount As UInteger = 65536UI
                        Dim chunkBuffer As New StringBuilder(CInt(charCount))
                        Scode = Filter.GetText(charCount, chunkBuffer)
                        If charCount > 0 AndAlso chunkBuffer.Length > 0 Then
                            ' Only the first charCount characters are appended, the count this call
                            ' wrote.
                            FileContents.Append(chunkBuffer.ToString(0, CInt(charCount)))
                            ' Keeps words at chunk or buffer boundaries from running together.
                            FileContents.Append(" ")
                        End If
                    End While
                End If
            End While
        Finally
            If Filter IsNot Nothing Then
                Marshal.ReleaseComObject(Filter)
            End If
        End Try
        Return FileContents.ToString()
    End Function
    ''' <summary>
    ''' Only forwards to Extract.
    ''' </summary>
    Private Function getBody(ByVal path As String) As String

        Return Extract(path)
    End Function

End Class

End Namespace
