' Fixed 409 result; PROPPATCH uses it to mark read-only properties.
Namespace System.Web.WebDAV.Server.Response
	Friend Class ConflictResponse
		Inherits WebDAVResponse

		Public Sub New()
			MyBase.New(409, "Conflict")
		End Sub
	End Class
End Namespace
