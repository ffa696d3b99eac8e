Imports System.Web.WebDAV.Server.Response

Namespace System.Web.WebDAV.Server
	''' <summary> A lock-null resource </summary>
	Public Interface ILockNull
		Inherits IHierarchyItem, ILock

		''' <summary>
		''' Convert the lock-null resource to a normal resource to respond to a PUT request
		''' </summary>
		''' <param name="content">Stream to write to the new resource.</param>
		''' <param name="contentType">Content type of the stream.</param>
        Function ConvertToResource(ByVal content As System.IO.Stream, ByVal contentType As String) As WebDAVResponse

		''' <summary>
		''' Convert the lock-null resource to a folder to respond to a MKCOL request.
		''' </summary>
		Function ConvertToFolder() As WebDAVResponse

	End Interface
End Namespace
