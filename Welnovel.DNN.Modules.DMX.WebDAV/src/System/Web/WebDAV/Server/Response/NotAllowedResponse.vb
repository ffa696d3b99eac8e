' Fixed 405 result, the same status UNLOCK raises for unlockable items.
Namespace System.Web.WebDAV.Server.Response
	Public Class NotAllowedResponse
		Inherits WebDAVResponse

		Public Sub New()
			MyBase.New(405, "Method Not Allowed")
		End Sub
	End Class
End Namespace
