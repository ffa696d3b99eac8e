Imports System.Web.WebDAV.Server.Response

Namespace System.Web.WebDAV.Server

    ''' <summary>
    ''' Interface which all lockable webdav resources implement
    ''' </summary>
    Public Interface ILock

#Region "Properties"
        ''' <summary>
        ''' Gets an array of the locks which are active on the resource
        ''' </summary>
        ReadOnly Property ActiveLocks() As LockInfo()
#End Region

#Region "Methods"
        ''' <summary>
        ''' Request to lock the resource
        ''' </summary>
        ''' <param name="lockInfo">The parameters and response from the lock operation</param>
        ''' <remarks>Covers implicit and explicit locking creation requests</remarks>
        Function Lock(ByRef lockInfo As LockInfo) As WebDAVResponse

        ''' <summary>
        ''' Request to refresh the lock at the resource
        ''' </summary>
        ''' <param name="lockInfo">The parameters and response from the lock operation</param>
        ''' <remarks>Covers refresh request</remarks>
        Function RefreshLock(ByRef lockInfo As LockInfo) As WebDAVResponse
        ''' <summary>
        ''' lockToken is the bare token that GuidFromToken returns, without angle brackets or the
        ''' scheme prefix.
        ''' </summary>
        Function Unlock(ByVal lockToken As String) As WebDAVResponse
#End Region

    End Interface
End Namespace
