' Fixed 200 result; IsSuccess holds because 200 \ 100 is 2.
Namespace System.Web.WebDAV.Server.Response
	Public Class OkResponse
		Inherits WebDAVResponse

		Public Sub New()
			MyBase.New(200, "OK")
		End Sub
	End Class
End Namespace
