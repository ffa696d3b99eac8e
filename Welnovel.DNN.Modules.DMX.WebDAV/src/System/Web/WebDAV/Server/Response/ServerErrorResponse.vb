' Fixed 500 result; IsSuccess is false because 500 \ 100 is 5.
Namespace System.Web.WebDAV.Server.Response
	Public Class ServerErrorResponse
		Inherits WebDAVResponse

		Public Sub New()
			MyBase.New(500, "Internal server error")
		End Sub
	End Class
End Namespace
