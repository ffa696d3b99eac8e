Imports System.Web.WebDAV.Server.Handler
Imports System.Web.WebDAV.Server.Response

Namespace System.Web.WebDAV.Server
	''' <summary>
	''' Runs one WebDAV request: picks the handler for the HTTP method and turns a DavException
	''' into the status line. A subclass maps request paths to items.
	''' </summary>
	Public MustInherit Class Engine
		Private m_request As Request
		Private m_response As IResponse

		''' <summary>
		''' Returns the item addressed by the URL path, or Nothing when there is none.
		''' </summary>
		Public MustOverride Function GetHierarchyItem(ByVal path As String) As IHierarchyItem

		''' <summary> The stream the handlers read the request body from. </summary>
		Public ReadOnly Property FilterStreamInput() As IO.Stream
			Get
				Return m_request.InputStream
			End Get
		End Property

		''' <summary> The stream the handlers write the response body to. </summary>
		Public ReadOnly Property FilterStreamOutput() As IO.Stream
			Get
				Return m_response.OutputStream
			End Get
		End Property

		Public Sub Run(ByVal request As Request, ByVal response As IResponse)
			m_request = request
			m_response = response

			Dim handler As BaseDAVHandler
			Select Case request.HttpMethod.ToUpperInvariant()
				Case "OPTIONS"
					handler = New OptionsDAVHandler(Me, request, response)
				Case "PROPFIND"
					handler = New PropfindDAVHandler(Me, request, response)
				Case "PROPPATCH"
					handler = New ProppatchDAVHandler(Me, request, response)
				Case "GET"
					handler = New GetDAVHandler(Me, request, response)
				Case "HEAD"
					handler = New HeadDAVHandler(Me, request, response)
				Case "PUT"
					handler = New PutDAVHandler(Me, request, response)
				Case "POST"
					handler = New PostDAVHandler(Me, request, response)
				Case "DELETE"
					handler = New DeleteDAVHandler(Me, request, response)
				Case "MKCOL"
					handler = New MkcolDAVHandler(Me, request, response)
				Case "COPY"
					handler = New CopyDAVHandler(Me, request, response)
				Case "MOVE"
					handler = New MoveDAVHandler(Me, request, response)
				Case "LOCK"
					handler = New LockDAVHandler(Me, request, response)
				Case "UNLOCK"
					handler = New UnlockDAVHandler(Me, request, response)
				Case Else
					handler = Nothing
			End Select

			Try
				If handler Is Nothing Then
					Throw New DavException(501, "Not Implemented")
				End If
				handler.Go()
			Catch ex As DavException
				response.StatusCode = ex.code
				response.StatusDescription = ex.description
			Catch ex As Exception
				' Anything else the items or handlers throw is logged and answered with 500.
				partners.Framework.Logger.FileLogger.WriteMessage(partners.Framework.Logger.LogLevel.Error, ex.Message, ex.StackTrace)
				Dim serverError As New ServerErrorResponse
				response.StatusCode = serverError.Code
				response.StatusDescription = serverError.Description
			End Try
		End Sub
	End Class
End Namespace
