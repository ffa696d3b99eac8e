' Fixed 412 result, the same status PUT raises for unmatched lock tokens.
Namespace System.Web.WebDAV.Server.Response
	Public Class PreconditionFailedResponse
		Inherits WebDAVResponse

		Public Sub New()
			MyBase.New(412, "Precondition Failed")
		End Sub
	End Class
End Namespace
