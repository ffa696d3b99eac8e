Imports System.Web.WebDAV.Server.Response

Namespace System.Web.WebDAV.Server
	''' <summary> A hierarchy item that is addressable in a WebDav directory structure. </summary>
	Public Interface IHierarchyItem

		''' <summary>
		''' The name of the item. This name is used as the last segment in the URL 
		''' that addresses the item.
		''' </summary>
		ReadOnly Property Name() As String

		''' <summary>
		''' The parent folder of the item, or Nothing if the item is the root folder.
		''' </summary>
		ReadOnly Property Parent() As IFolder

		''' <summary>
		''' The date that the item was created.
		''' </summary>
		ReadOnly Property Created() As Date

		''' <summary>
		''' The date that the item was last written to.
		''' </summary>
		ReadOnly Property Modified() As Date

		''' <summary>
		''' Copies the item.
		''' </summary>
		''' <param name="folder">The folder to copy the item into.</param>
		''' <param name="destName">The name of the item in the new location.</param>
		''' <param name="deep">Whether to perform a recursive copy (for folders).</param>
		Function CopyTo(ByVal folder As IFolder, ByVal destName As String, ByVal deep As Boolean) As WebDAVResponse

		''' <summary>
		''' Moves the item.
		''' </summary>
		''' <param name="folder">The destination folder.</param>
		''' <param name="destName">The new name of the item.</param>
		Function MoveTo(ByVal folder As IFolder, ByVal destName As String) As WebDAVResponse

		''' <summary>
		''' Deletes the item.
		''' </summary>
		Function Delete() As WebDAVResponse

		''' <summary>
		''' Obtains the requested properties of the item. 
		''' </summary>
		''' <param name="props">On entry, contains the properties that should be
		''' retrieved. On exit, contains the values of the properties.</param>
		''' <remarks>The implementation of this method should set the value of each
		''' requested property.  If a requested property cannot be read for some reason,
		''' the property error code on entry should be set to the errc attribute from
		''' the WebDAV header. If the errc attribute was not present, and no error code
		''' was set, then an internal server error will be reported.</remarks>
		Function GetProperties(ByRef props As List(Of [Property])) As WebDAVResponse

		''' <summary>
		''' Updates the properties of the item.
		''' </summary>
		''' <param name="setProps">Contains list of properties to set.</param>
		''' <param name="delProps">Contains list of properties to delete.</param>
		''' <remarks>The implementation of this method should set or delete the
		''' requested properties.  If a requested property cannot be set or deleted
		''' for some reason, the property error code on entry should be set to the
		''' errc attribute from the WebDAV header. If the errc attribute was not
		''' present, and no error code was set, then an internal server error will 
		''' be reported.
		''' <p>Except for server error situations, where the method should raise an 
		''' exception, this method should always return WebDavStatus.Multistatus.</p>
		''' </remarks>
		Function UpdateProperties(ByVal setProps As List(Of [Property]), ByVal delProps As List(Of [Property])) As WebDAVResponse

	End Interface
End Namespace
