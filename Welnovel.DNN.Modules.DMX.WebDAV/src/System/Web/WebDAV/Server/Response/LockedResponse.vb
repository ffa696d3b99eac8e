' Fixed 423 result; IsSuccess is false because 423 \ 100 is 4.
Namespace System.Web.WebDAV.Server.Response
	Friend Class LockedResponse
		Inherits WebDAVResponse

		Public Sub New()
			MyBase.New(423, "Locked")
		End Sub
	End Class
End Namespace
