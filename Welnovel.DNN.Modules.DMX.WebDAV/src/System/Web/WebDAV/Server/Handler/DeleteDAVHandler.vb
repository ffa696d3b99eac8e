Imports System.Web.WebDAV.Server.Response

Namespace System.Web.WebDAV.Server.Handler
	''' <summary>
	''' Handles DELETE. The item deletes itself, a folder with its contents; a result per item
	''' is sent as a multistatus document, any other result as the status line.
	''' </summary>
	Friend Class DeleteDAVHandler
		Inherits BaseDAVHandler

		Sub New(ByVal engine As Engine, ByVal request As Request, ByVal response As IResponse)
			MyBase.New(engine, request, response)
		End Sub

		Public Overrides Sub Go()
			Dim item As IHierarchyItem = GetItemByPath(RequestPath)
			RequireExists(item)

			Dim result As WebDAVResponse = item.Delete()
			Dim mr As MultistatusResponse = TryCast(result, MultistatusResponse)
			If mr IsNot Nothing Then
				StartMultiStatusResponse()
				For Each ir As ItemResponse In mr.Responses
					AddStatusResponse(ir)
				Next
				EndMultiStatusResponse()
			Else
				SetStatus(result.Code, result.Description)
			End If
		End Sub

	End Class
End Namespace
