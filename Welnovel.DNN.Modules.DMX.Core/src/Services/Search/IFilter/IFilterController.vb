' Extracts indexable text from an entry's file through the Windows IFilter chosen by the entry's
' original file extension. TryGetContents loads the filter, copies the file into a memory stream
' the filter reads, and walks its chunks with ExtractTextFromIFilter. That method drains each text
' chunk through ExtractTextFromChunk, and NativeMethods holds the two native calls. When no filter
' is found, False comes back with a message; later errors propagate as exceptions.
Option Strict On
Option Explicit On
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports System.Runtime.InteropServices.ComTypes
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Services.Search.IFilter

Public Class IFilterController

    Public Shared Function TryGetContents(ByVal Entry As EntryInfo, ByVal FilePath As String, ByRef ReturnedContents As String, ByRef ErrorMessage As String) As Boolean
        Dim pStream As IStream = Nothing
        Dim pFlags As FilterFlags
        Dim pFilter As IFilter = Nothing
        Dim ret As FilterReturnCodes
        Try
            ' The filter is picked by the extension of OriginalFileName, not of FilePath, so a
            ' stored file with another extension or none is still matched by its original type.
            ret = NativeMethods.LoadIFilter(System.IO.Path.GetExtension(Entry.OriginalFileName), Nothing, pFilter)
        Catch ex As DllNotFoundException
            ' A system without query.dll (not Windows) has no IFilter for any file.
            ret = FilterReturnCodes.E_FAIL
        End Try
        If ret <> FilterReturnCodes.S_OK Then
            ReturnedContents = ""
            ErrorMessage = "No IFilter"
            Return False
        End If
        Dim Info As New FileInfo(FilePath)
        Dim fileLength As Long = Info.Length
        Dim bytes() As Byte
        Using stream As FileStream = New FileStream(FilePath, FileMode.Open, FileAccess.Read)
            Using fileReader As BinaryReader = New BinaryReader(stream)
                bytes = fileReader.ReadBytes(CInt(fileLength))
            End Using
        End Using
        Dim ip As IntPtr
        ' The file bytes are copied to unmanaged memory, and CreateStreamOnHGlobal is told to free
        ' that memory when the stream is released.
        ip = Marshal.AllocHGlobal(bytes.Length)
        Marshal.Copy(bytes, 0, ip, bytes.Length)
        Try
            NativeMethods.CreateStreamOnHGlobal(ip, True, pStream)
            CType(pFilter, IPersistStream).Load(pStream)
            ' Initializes the filter for indexing only; the flags it returns are not used
            ' afterwards.
            pFilter.Init(FilterInit.IFILTER_INIT_INDEXING_ONLY, 0, IntPtr.Zero, pFlags)
            ReturnedContents = ExtractTextFromIFilter(pFilter)
            ErrorMessage = ""
            Return True
        Finally
            ' Both COM objects are released whether extraction succeeds or throws.
            If pFilter IsNot Nothing Then Marshal.ReleaseComObject(pFilter)
            If pStream IsNot Nothing Then Marshal.ReleaseComObject(pStream)
        End Try
    End Function

    Private Shared Function ExtractTextFromIFilter(ByVal filter As IFilter) As String
        Dim sb As New StringBuilder()

        Dim stat As StatChunk = Nothing

        ' Reads chunks until the filter reports the end; non-text chunks are skipped, and failure
        ' codes other than end of chunks are raised as exceptions.
        While True
            Dim ret As FilterReturnCodes = filter.GetChunk(stat)

            ' if the return type is text then proceed
            ' we also have the option to process images hyperlinks etc.
            If ret = FilterReturnCodes.S_OK AndAlso stat.flags = ChunkState.CHUNK_TEXT Then
                sb.Append(ExtractTextFromChunk(filter, stat))
            End If
            If ret = FilterReturnCodes.FILTER_E_END_OF_CHUNKS Then
                ' we have reached the end break off and do not throw any exception as this is normal
                ' indicates we have reached the end of the chunks available
                Exit While
            End If
            Marshal.ThrowExceptionForHR(CInt(ret))
        End While

        Return sb.ToString()
    End Function

    Private Shared Function ExtractTextFromChunk(ByVal filter As IFilter, ByVal chunk As StatChunk) As String
        Dim sb As New StringBuilder()
        Dim ret As FilterReturnCodes = FilterReturnCodes.S_OK
        While ret = FilterReturnCodes.S_OK
            ' Each call offers a 16384-character buffer, and the length appended is taken from
            ' maxChar after the call.
            Dim maxChar As Integer = 16384
            Dim sBuffer As New StringBuilder(maxChar)
            ret = filter.GetText(maxChar, sBuffer)
            If ret = FilterReturnCodes.S_OK OrElse ret = FilterReturnCodes.FILTER_S_LAST_TEXT Then
                If maxChar > 0 AndAlso sBuffer.Length > 0 Then
                    sb.Append(sBuffer.ToString(0, maxChar))
                End If
            End If
            ' A no-text result returns an empty string, dropping any text already gathered for
            ' this chunk.
            If ret = FilterReturnCodes.FILTER_E_NO_TEXT Then
                Return String.Empty
            End If
            ' Stops after the last buffer or when the chunk has no more text.
            If ret = FilterReturnCodes.FILTER_S_LAST_TEXT OrElse ret = FilterReturnCodes.FILTER_E_NO_MORE_TEXT Then
                ' the last buffer reached
                Exit While
            End If
        End While
        Return sb.ToString()
    End Function

End Class

''' <summary>
''' LoadIFilter from query.dll finds the registered filter for a path or extension, and
''' CreateStreamOnHGlobal from ole32.dll wraps a memory block as a COM stream.
''' </summary>
Friend NotInheritable Class NativeMethods

    <DllImport("query.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function LoadIFilter(ByVal pwcsPath As String, <MarshalAs(UnmanagedType.IUnknown)> ByVal pUnkOuter As Object, ByRef ppIUnk As IFilter) As FilterReturnCodes
    End Function

    <DllImport("ole32.dll")> _
    Public Shared Function CreateStreamOnHGlobal(ByVal hGlobal As IntPtr, ByVal fDeleteOnRelease As Boolean, ByRef ppstm As IStream) As Integer
    End Function
End Class

End Namespace
