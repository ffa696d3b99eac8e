Imports System.Web.WebDAV.Server.Response

Namespace System.Web.WebDAV.Server
	''' <summary>
	''' Interface for handling requests for a resource, such as a file.
	''' </summary>
	Public Interface IResource
		Inherits IHierarchyItem

		''' <summary>
		''' Gets the content type of the resource.
		''' </summary>
		''' <remarks>This content type should be suitable for including in a Content-Type
		''' header when the resource is sent via the GET method.</remarks>
		ReadOnly Property ContentType() As String

		''' <summary>
		''' Writes the content of the resource to a stream.
		''' </summary>
		''' <param name="output">The output stream.</param>
		''' <param name="startIndex">The index at which to start writing to the stream.</param>
		''' <param name="count">The number of bytes to write.</param>
		Function WriteToStream(ByVal output As IO.Stream, ByVal startIndex As Long, ByVal count As Long) As WebDAVResponse

		''' <summary>
		''' Reads the content of the resource from a stream.
		''' </summary>
		''' <param name="content">The stream from which to obtain the content.</param>
		''' <param name="contentType">The exact value (including parameters) of the content-type request header.</param>
		Function SaveFromStream(ByVal content As IO.Stream, ByVal contentType As String) As WebDAVResponse

		''' <summary>
		''' Gets the length of the resource.
		''' </summary>
		''' <remarks>Set the contentLength to -1 if the size is not known.</remarks>
		ReadOnly Property ContentLength() As Long
	End Interface
End Namespace
