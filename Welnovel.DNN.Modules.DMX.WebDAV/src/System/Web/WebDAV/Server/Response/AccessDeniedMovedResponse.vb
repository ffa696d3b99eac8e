' Reuses the 401 Access Denied status unchanged as a separate response type.
Namespace System.Web.WebDAV.Server.Response
	Friend Class AccessDeniedMovedResponse
		Inherits AccessDeniedResponse

		Public Sub New()
		End Sub
	End Class
End Namespace
