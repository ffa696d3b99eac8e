Namespace System.Web.WebDAV.Server
#Region "LockInfo"
    ''' <summary>
    ''' Structure for holding lock information.
    ''' </summary>
    Public Structure LockInfo

#Region "Fields"
        ''' <summary>
        ''' Token that defines the lock.
        ''' </summary>
        Public Token As String

        ''' <summary>
        ''' Gets or sets a value indicating whether the lock is a shared lock.
        ''' </summary>
        ''' <remarks>WebDAV resources may only be locked using one form
        ''' of lock (shared or exclusive) or the other, not both.</remarks>
        Public [Shared] As Boolean

        ''' <summary>
        ''' Gets or sets a value indicating whether the lock is a deep lock.
        ''' </summary>
        ''' <remarks>A deep lock implies a lock on sub resources
        ''' below the node to which a deep locking request is made.</remarks>
        Public Deep As Boolean

        ''' <summary>
        ''' Gets or sets the time in seconds to expire the lock.
        ''' </summary>
        Public Timeout As Long

        ''' <summary>
        ''' Gets or sets the owner of the lock.
        ''' </summary>
        ''' <remarks>The server MUST require the Authorization header in order to 
        ''' create a locking request and include enough information to discover 
        ''' the owner when performing a lock refresh request or lock discovery request.</remarks>
        Public Owner As String
#End Region

    End Structure
#End Region
End Namespace
