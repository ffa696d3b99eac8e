Imports System.Web.WebDAV.Server.Response

Namespace System.Web.WebDAV.Server
	''' <summary>
	''' Interface for providing locking support for folder items.
	''' </summary>
	Public Interface IFolderLock
		Inherits ILock

		''' <summary>
		''' Creates a lock-null resource as a child of the folder.
		''' </summary>
		''' <param name="newItemName">The name of the resource to be created.</param>
		''' <param name="lockInfo">The lockinfo states of the lock-null resource</param>
		Function CreateLockNull(ByVal newItemName As String, ByRef lockInfo As LockInfo) As WebDAVResponse
	End Interface
End Namespace
