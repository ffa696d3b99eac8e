' Lists the entries of one directory through the Win32 FindFirstFile and FindNextFile calls, and
' yields each entry as a path built from the base path and the file name. The constructor starts
' the search and keeps the first result. MoveNext hands that result out first, then asks for more
' and skips entries excluded by the file and directory flags as well as "." and "..". The object
' is its own enumerator and cannot be reset, so it supports a single pass, and Dispose must be
' called to release the find handle.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Common.Windows.FileHandling
    Public Class FileSystemEnumerator
        Implements IEnumerable(Of String), IEnumerator(Of String)

        Private _normalizedPath As String
        Private _normalizedSearchPattern As String
        Private _includeDirectories As Boolean
        Private _includeFiles As Boolean
        Private _basePath As String
        ''' <summary>
        ''' Filled first by FindFirstFile and then by each FindNextFile, and read by Current; it
        ''' always holds the latest entry.
        ''' </summary>
        Private _findData As Interop.NativeMethods.WIN32_FIND_DATA
        Private _handle As Interop.SafeFindHandle
        ''' <summary>
        ''' True while the entry loaded by FindFirstFile has not yet been handed out by MoveNext.
        ''' </summary>
        Private _firstPending As Boolean

        Sub New(normalizedPath As String, normalizedSearchPattern As String, includeDirectories As Boolean, includeFiles As Boolean)
            _normalizedPath = normalizedPath
            _normalizedSearchPattern = normalizedSearchPattern
            _includeDirectories = includeDirectories
            _includeFiles = includeFiles
            ' Current joins names to this stripped path, not to the path handed to FindFirstFile.
            _basePath = LongPathCommon.RemoveLongPathPrefix(normalizedPath)

            '-- Work-around for FindFirstFile(): From MSDN:
            '   In the ANSI version of this function, the name is limited to MAX_PATH characters.
            '   To extend this limit to 32,767 wide characters, call the Unicode version of the
            '   function and prepend "\\?\" to the path. For more information, see Naming Files,
            '   Paths, and Namespaces.
            _handle = BeginFind(Path.Combine(normalizedPath, normalizedSearchPattern), _findData)
            ' A Nothing handle means the search found nothing, so no first entry is pending and
            ' MoveNext returns False at once.
            _firstPending = _handle IsNot Nothing
        End Sub

        ''' <summary>
        ''' Returns the same instance each time, so a second For Each continues from where the first
        ''' stopped instead of starting over.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator(Of String) Implements IEnumerable(Of String).GetEnumerator
            Return Me
        End Function

        Public Function IEnumerator_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Public ReadOnly Property Current As String Implements IEnumerator(Of String).Current
            Get
                Return Path.Combine(_basePath, _findData.cFileName)
            End Get
        End Property

        Private ReadOnly Property IEnumerator_Current As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

        ''' <summary>
        ''' Loops until an entry passes the filters or the search ends. For example, with files
        ''' excluded, a directory holding one file and one subfolder yields only the subfolder.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Do
                Dim found As Boolean
                If _firstPending Then
                    _firstPending = False
                    found = True
                Else
                    ' With no handle, found is False and enumeration ends without any native call.
                    found = _handle IsNot Nothing AndAlso Interop.NativeMethods.FindNextFile(_handle, _findData)
                End If
                If found Then
                    If IsDirectory(_findData.dwFileAttributes) Then
                        ' The "." and ".." entries that the search returns are skipped here, but
                        ' only when directories are included at all.
                        If _includeDirectories AndAlso Not IsCurrentOrParentDirectory(_findData.cFileName) Then
                            Return True
                        End If
                    ElseIf _includeFiles Then
                        Return True
                    End If
                Else
                    Return False
                End If
            Loop
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            Throw New NotSupportedException()
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' The handle is released on the first call only, and the disposing argument is
            ' ignored.
            If Not Me.disposedValue Then
                If _handle IsNot Nothing Then
                    _handle.Dispose()
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        ''' <summary>
        ''' Error code 2, ERROR_FILE_NOT_FOUND, becomes a Nothing handle so that an empty result is
        ''' not an error. Every other failure is turned into an exception, which escapes from the
        ''' constructor.
        ''' </summary>
        Private Shared Function BeginFind(normalizedPathWithSearchPattern As String, ByRef findData As Interop.NativeMethods.WIN32_FIND_DATA) As Interop.SafeFindHandle
            Dim searchHandle = Interop.NativeMethods.FindFirstFile(normalizedPathWithSearchPattern, findData)
            If searchHandle.IsInvalid Then
                Dim errorCode = Marshal.GetLastWin32Error
                If errorCode = 2 Then
                    Return Nothing
                End If
                Throw LongPathCommon.GetExceptionFromWin32Error(errorCode)
            End If
            Return searchHandle
        End Function

        Public Shared Function IsDirectory(attributes As FileAttributes) As Boolean
            Return (attributes And FileAttributes.Directory) = FileAttributes.Directory
        End Function

        Private Shared Function IsCurrentOrParentDirectory(directoryName As String) As Boolean
            Return directoryName.Equals(".", StringComparison.OrdinalIgnoreCase) OrElse directoryName.Equals("..", StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

End Namespace
