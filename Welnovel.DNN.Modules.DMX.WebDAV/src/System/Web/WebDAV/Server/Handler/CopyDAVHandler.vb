Imports System.Web.WebDAV.Server.Response

Namespace System.Web.WebDAV.Server.Handler
	''' <summary>
	''' Handles COPY to the Destination header's path. Depth 0 copies a folder without its
	''' contents, infinity (the default) with them; an existing destination needs Overwrite T.
	''' </summary>
	Friend Class CopyDAVHandler
		Inherits BaseDAVHandler

		Sub New(ByVal engine As Engine, ByVal request As Request, ByVal response As IResponse)
			MyBase.New(engine, request, response)
		End Sub

		Public Overrides Sub Go()
			If Destination = RequestPath Then
				' Cannot copy an item onto itself
				Throw New DavException(403, "Forbidden")
			End If

			Dim deep As Boolean
			If Depth = "0" Then
				deep = False
			ElseIf Depth Is Nothing OrElse Depth.ToLower() = "infinity" Then
				deep = True
			Else
				Throw New DavException(400, "Bad Request")
			End If

			Dim srcItem As IHierarchyItem = GetItemByPath(RequestPath)
			RequireExists(srcItem)

			Dim destPath As String = Destination
			Dim newName As String = ""
			Dim newParent As IFolder = GetParentAndName(destPath, newName)
			If GetItemByPath(destPath) IsNot Nothing Then
				RequireOverwrite()
			End If

			Dim response As WebDAVResponse = srcItem.CopyTo(newParent, newName, deep)
			Dim mr As MultistatusResponse = TryCast(response, MultistatusResponse)
			If mr IsNot Nothing Then
				StartMultiStatusResponse()
				For Each ir As ItemResponse In mr.Responses
					AddStatusResponse(ir)
				Next
				EndMultiStatusResponse()
			Else
				SetStatus(response.Code, response.Description)
			End If
		End Sub

	End Class
End Namespace
