Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

Namespace Common.Windows.FileHandling

    ''' <summary>
    ''' Path helpers for paths longer than MAX_PATH: on Windows paths get the "\\?\" prefix that
    ''' lifts the limit; elsewhere (Mono) they go to System.IO unchanged.
    ''' </summary>
    Public Class LongPathCommon

        ''' <summary>
        ''' The "\\?\" prefix is only valid in front of a full path, which is why NormalizeLongPath
        ''' makes the path absolute before adding it.
        ''' </summary>
        Private Const LongPathPrefix As String = "\\?\"

        Friend Shared ReadOnly Property IsWindows As Boolean
            Get
                ' Only Windows uses a backslash as its directory separator, so this check tells
                ' Windows apart from other platforms.
                Return Path.DirectorySeparatorChar = "\"c
            End Get
        End Property

        Friend Shared Function NormalizeLongPath(ByVal path As String) As String
            ' A path that already has the prefix comes back unchanged, so normalizing twice does
            ' no harm.
            If Not IsWindows OrElse path.StartsWith(LongPathPrefix) Then Return path
            ' Example: "C:\a\..\b" becomes "\\?\C:\b", and a relative path is first resolved
            ' against the current directory.
            Return LongPathPrefix & IO.Path.GetFullPath(path)
        End Function

        Public Shared Function RemoveLongPathPrefix(ByVal normalizedPath As String) As String
            ' This reverses NormalizeLongPath. Nothing, or a path without the prefix, is returned
            ' as given.
            If normalizedPath IsNot Nothing AndAlso normalizedPath.StartsWith(LongPathPrefix) Then Return normalizedPath.Substring(LongPathPrefix.Length)
            Return normalizedPath
        End Function

        Public Shared Function GetExceptionFromWin32Error(ByVal errorCode As Integer) As Exception
            ' The message is the system text for errorCode.
            Dim message As String = New Win32Exception(errorCode).Message
            Select Case errorCode
                Case 2 : Return New FileNotFoundException(message)
                Case 3 : Return New DirectoryNotFoundException(message)
                Case 5 : Return New UnauthorizedAccessException(message)
                Case 206 : Return New PathTooLongException(message)
                Case 995 : Return New OperationCanceledException(message)
                ' Here the HRESULT comes from the thread's last Win32 error, not from errorCode,
                ' so this is only meaningful when called right after the failing native call.
                Case Else : Return New IOException(message, Marshal.GetHRForLastWin32Error())
            End Select
        End Function

    End Class

    Public Class LongPathDirectory

        Public Shared Function Exists(ByVal path As String) As Boolean
            Return Directory.Exists(LongPathCommon.NormalizeLongPath(path))
        End Function

        Public Shared Sub Create(ByVal path As String)
            Directory.CreateDirectory(LongPathCommon.NormalizeLongPath(path))
        End Sub

        ''' <summary>Deletes the folder with everything in it.</summary>
        Public Shared Sub Delete(ByVal path As String)
            ' The True argument deletes subfolders and files too.
            Directory.Delete(LongPathCommon.NormalizeLongPath(path), True)
        End Sub

        Public Shared Function EnumerateDirectories(ByVal path As String) As IEnumerable(Of String)
            ' On Windows the prefixed path goes to FileSystemEnumerator with the pattern "*". On
            ' other platforms, System.IO enumerates the plain path.
            If LongPathCommon.IsWindows Then Return New FileSystemEnumerator(LongPathCommon.NormalizeLongPath(path), "*", True, False)
            Return Directory.EnumerateDirectories(path)
        End Function

        Public Shared Function EnumerateFiles(ByVal path As String) As IEnumerable(Of String)
            If LongPathCommon.IsWindows Then Return New FileSystemEnumerator(LongPathCommon.NormalizeLongPath(path), "*", False, True)
            Return Directory.EnumerateFiles(path)
        End Function

        ''' <summary>The name of the last folder in the path.</summary>
        Public Shared Function CurrentDirectoryName(ByVal path As String) As String
            ' Trailing separators are trimmed first, so "C:\a\b\" gives "b" rather than "".
            Return IO.Path.GetFileName(path.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar))
        End Function

    End Class

    Public Class LongPathFile

        Public Shared Function Exists(ByVal path As String) As Boolean
            Return File.Exists(LongPathCommon.NormalizeLongPath(path))
        End Function

        Public Shared Function Open(ByVal path As String, ByVal mode As FileMode, ByVal access As FileAccess) As FileStream
            ' FileShare.None keeps other opens of the file from succeeding while this stream is
            ' open.
            Return Open(path, mode, access, FileShare.None)
        End Function

        Public Shared Function Open(ByVal path As String, ByVal mode As FileMode, ByVal access As FileAccess, ByVal share As FileShare) As FileStream
            Return New FileStream(LongPathCommon.NormalizeLongPath(path), mode, access, share)
        End Function

        Public Shared Sub Delete(ByVal path As String)
            File.Delete(LongPathCommon.NormalizeLongPath(path))
        End Sub

        ''' <summary>
        ''' This is string handling only. The path is not normalized and the file is not touched.
        ''' </summary>
        Public Shared Function CurrentFileName(ByVal path As String) As String
            Return IO.Path.GetFileName(path)
        End Function

        Public Shared Function CurrentFileExtension(ByVal path As String) As String
            Return IO.Path.GetExtension(path)
        End Function

        Public Shared Function FileModificationDate(ByVal path As String) As Date
            ' The time is local. For a missing file, File.GetLastWriteTime returns a fixed early
            ' time instead of throwing.
            Return File.GetLastWriteTime(LongPathCommon.NormalizeLongPath(path))
        End Function

        ''' <summary>Whether the file was written at or after the given time.</summary>
        Public Shared Function FileIsModified(ByVal path As String, ByVal since As Date) As Boolean
            ' The comparison is inclusive, so a write exactly at since counts as modified.
            Return FileModificationDate(path) >= since
        End Function

    End Class

    Namespace Interop

        ''' <summary>
        ''' FindFirstFile signals failure with the handle value -1, which this base class treats as
        ''' invalid, as it does 0.
        ''' </summary>
        Public NotInheritable Class SafeFindHandle
            Inherits SafeHandleZeroOrMinusOneIsInvalid

            Private Sub New()
                ' True marks the handle as owned, so ReleaseHandle runs when it is disposed or
                ' finalized.
                MyBase.New(True)
            End Sub

            Protected Overrides Function ReleaseHandle() As Boolean
                Return NativeMethods.FindClose(handle)
            End Function
        End Class

        Public NotInheritable Class NativeMethods

            ''' <summary>
            ''' The sequential Unicode layout matches the native find data, and the file name
            ''' buffers hold 260 and 14 characters.
            ''' </summary>
            <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
            Public Structure WIN32_FIND_DATA
                Public dwFileAttributes As FileAttributes
                Public ftCreationTime As ComTypes.FILETIME
                Public ftLastAccessTime As ComTypes.FILETIME
                Public ftLastWriteTime As ComTypes.FILETIME
                Public nFileSizeHigh As Integer
                ''' <summary>
                ''' The size is split into two 32-bit halves, read as unsigned: high 1 and low 0
                ''' mean 4294967296 bytes.
                ''' </summary>
                Public nFileSizeLow As Integer
                Public dwReserved0 As Integer
                Public dwReserved1 As Integer
                <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public cFileName As String
                <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)> Public cAlternate As String
            End Structure

            ''' <summary>
            ''' SetLastError keeps the native error code, so Marshal.GetLastWin32Error can read it
            ''' for GetExceptionFromWin32Error.
            ''' </summary>
            <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
            Public Shared Function FindFirstFile(ByVal lpFileName As String, ByRef lpFindFileData As WIN32_FIND_DATA) As SafeFindHandle
            End Function

            <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
            Public Shared Function FindNextFile(ByVal hFindFile As SafeFindHandle, ByRef lpFindFileData As WIN32_FIND_DATA) As Boolean
            End Function

            ''' <summary>
            ''' This takes a raw IntPtr because ReleaseHandle passes the handle value itself, not
            ''' the SafeFindHandle.
            ''' </summary>
            <DllImport("kernel32.dll", SetLastError:=True)>
            Public Shared Function FindClose(ByVal hFindFile As IntPtr) As Boolean
            End Function

        End Class

    End Namespace

End Namespace
