' Fixed 204 result; IsSuccess is true because 204 \ 100 is 2.
Namespace System.Web.WebDAV.Server.Response
	Public Class NoContentResponse
		Inherits WebDAVResponse

		Public Sub New()
			MyBase.New(204, "No Content")
		End Sub
	End Class
End Namespace
