' Fixed 424 result; PROPPATCH gives it to properties blocked by others.
Namespace System.Web.WebDAV.Server.Response
	Friend Class FailedDependencyResponse
		Inherits WebDAVResponse

		Public Sub New()
			MyBase.New(424, "Failed Dependency")
		End Sub
	End Class
End Namespace
