Imports System.Web.WebDAV.Server.Response

Namespace System.Web.WebDAV.Server.Handler
	''' <summary>
	''' Handles PUT. It overwrites an existing resource, turns a lock-null item into a resource, or
	''' creates a new resource in the parent folder.
	''' </summary>
	Friend Class PutDAVHandler
		Inherits BaseDAVHandler

		Sub New(ByVal engine As Engine, ByVal request As Request, ByVal response As IResponse)
			MyBase.New(engine, request, response)
		End Sub

		Public Overrides Sub Go()

			Dim result As WebDAVResponse

			' Get the hierarchy item.
			Dim item As IHierarchyItem = GetItemByPath(RequestPath)

			If (Not item Is Nothing) Then
				' Item already exists, overwrite it.
				' Check lock status.
				Dim lockableItem As ILock = TryCast(item, ILock)
				' Sending lock tokens to an item with no active locks fails with 412. The tokens
				' are not compared with the locks here.
				If (Not lockableItem Is Nothing) AndAlso m_request.ClientLockTokens.Count > 0 AndAlso lockableItem.ActiveLocks.Length = 0 Then
					' Lock tokens given but the item holds no locks.
					Throw New DavException(412, "Precondition Failed")
				End If

				If TypeOf item Is IResource Then
					Dim resource As IResource = TryCast(item, IResource)
					result = resource.SaveFromStream(m_request.InputStream, m_request.ContentType)
				ElseIf TypeOf item Is ILockNull Then
					' Lock-null resource.
					Dim lockNull As ILockNull = TryCast(item, ILockNull)
					result = lockNull.ConvertToResource(m_request.InputStream, m_request.ContentType)
				Else
					' Something else.
					result = New NotAllowedResponse
				End If
			Else
				' Item does not exist, determine the parent in which to create this resource.
				Dim parentFolder As IFolder
				Dim itemName As String = ""

				' Get the parent folder and name from the request path
				parentFolder = GetParentAndName(RequestPath, itemName)

				' Verify that the parent folder exists where it should.
				RequireParentExists(parentFolder)

				' Create the resource.
				result = parentFolder.CreateResource(itemName, m_request.InputStream, m_request.ContentType)
			End If
			' The status from the item's result is passed through unchanged.
			SetStatus(result.Code, result.Description)
		End Sub

	End Class
End Namespace
