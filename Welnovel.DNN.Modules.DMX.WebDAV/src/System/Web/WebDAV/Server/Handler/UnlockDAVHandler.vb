Imports System.Web.WebDAV.Server.Response

Namespace System.Web.WebDAV.Server.Handler
	Class UnlockDAVHandler
		Inherits BaseDAVHandler
		Sub New(ByVal engine As Engine, ByVal request As Request, ByVal response As IResponse)
			MyBase.New(engine, request, response)
		End Sub

		Public Overrides Sub Go()
			' Get the guid token from the Lock-Token header.
			Dim token As String
			Try
				' A missing or malformed Lock-Token header ends in 400 before any item lookup.
				' Only the part after the colon is kept as the token.
				token = m_request.GuidFromToken(m_request.Headers("Lock-Token"))
			Catch
				' Throw a bad request exception.  The requester did not specify a token
				' in a valid format.
				Throw New DavException(400, "Bad Request")
			End Try

			' Get the hierarchy item.
			Dim item As IHierarchyItem = GetItemByPath(RequestPath)

			RequireExists(item)

			Dim ilock As ILock = TryCast(item, ILock)

			' Items that cannot be locked answer 405.
			If TypeOf item Is ILock Then
				' Unlock this item.
				Dim result As WebDAVResponse = ilock.Unlock(token)
				SetStatus(result.Code, result.Description)
			Else
				' Not lockable, so return
				Throw New DavException(405, "Method Not Allowed")
			End If

		End Sub
	End Class
End Namespace
