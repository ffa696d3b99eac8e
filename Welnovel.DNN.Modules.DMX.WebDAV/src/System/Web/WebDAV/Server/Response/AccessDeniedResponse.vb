' Fixed 401 result; callers cannot change its code or description.
Namespace System.Web.WebDAV.Server.Response
	Friend Class AccessDeniedResponse
		Inherits WebDAVResponse

		Public Sub New()
			MyBase.New(401, "Access Denied")
		End Sub
	End Class
End Namespace
