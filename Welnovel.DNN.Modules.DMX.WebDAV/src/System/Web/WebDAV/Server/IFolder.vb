Imports System.Web.WebDAV.Server.Response

Namespace System.Web.WebDAV.Server
	''' <summary> Interface for processing requests on a folder. </summary>
	Public Interface IFolder
		Inherits IHierarchyItem

		''' <summary>
		''' Creates a resource as a child of the folder.
		''' </summary>
		''' <param name="name">The name of the resource to be created.</param>
		''' <param name="content">A stream containing the contents of the resource.</param>
		''' <param name="contentType">The value of the content-type request header, or null.</param>
		Function CreateResource(ByVal name As String, ByVal content As IO.Stream, ByVal contentType As String) As WebDAVResponse

		''' <summary>
		''' Creates a folder as a child of the folder.
		''' </summary>
		''' <param name="name">The name of the folder to be created.</param>
		Function CreateFolder(ByVal name As String) As WebDAVResponse

		''' <summary>
		''' Returns the children of the folder.
		''' </summary>
		ReadOnly Property Children() As IHierarchyItem()
	End Interface
End Namespace
