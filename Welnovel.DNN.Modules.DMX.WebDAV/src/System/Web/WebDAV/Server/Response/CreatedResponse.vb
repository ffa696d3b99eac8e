' Fixed 201 result with no configurable code or description.
Namespace System.Web.WebDAV.Server.Response
	Friend Class CreatedResponse
		Inherits WebDAVResponse

		Public Sub New()
			MyBase.New(201, "Created")
		End Sub
	End Class
End Namespace
