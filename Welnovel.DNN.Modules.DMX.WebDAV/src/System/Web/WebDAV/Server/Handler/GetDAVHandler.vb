Imports System.Web.WebDAV.Server.Response

Namespace System.Web.WebDAV.Server.Handler
	''' <summary>
	''' Handles GET: sends a resource's content with its type, modification date and entity tag.
	''' Folders have no content and answer 405.
	''' </summary>
	Friend Class GetDAVHandler
		Inherits BaseDAVHandler

		Sub New(ByVal engine As Engine, ByVal request As Request, ByVal response As IResponse)
			MyBase.New(engine, request, response)
		End Sub

		''' <summary> False for HEAD, which sends the headers of GET without the content. </summary>
		Protected Overridable ReadOnly Property SendsContent() As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides Sub Go()
			Dim item As IHierarchyItem = GetItemByPath(RequestPath)
			RequireExists(item)

			Dim resource As IResource = TryCast(item, IResource)
			If resource Is Nothing Then
				Throw New DavException(405, "Method Not Allowed")
			End If

			If SendsContent Then
				' The output is buffered, so the headers below still go out before the content, and
				' the length is the one actually written.
				Dim result As WebDAVResponse = resource.WriteToStream(m_engine.FilterStreamOutput, 0, resource.ContentLength)
				If Not result.IsSuccess Then
					SetStatus(result.Code, result.Description)
					Return
				End If
			ElseIf resource.ContentLength >= 0 Then
				m_response.ContentLength = resource.ContentLength
			End If

			If String.IsNullOrEmpty(resource.ContentType) Then
				m_response.ContentType = "application/octet-stream"
			Else
				m_response.ContentType = resource.ContentType
			End If
			AddHeader("Last-Modified", item.Modified.ToString("R"))
			AddHeader("ETag", """" & item.Modified.Ticks.ToString("x") & "-" & resource.ContentLength.ToString("x") & """")
			SetStatus(200, "OK")
		End Sub

	End Class

	''' <summary> Handles HEAD: the status and headers GET would give, without the content. </summary>
	Friend Class HeadDAVHandler
		Inherits GetDAVHandler

		Sub New(ByVal engine As Engine, ByVal request As Request, ByVal response As IResponse)
			MyBase.New(engine, request, response)
		End Sub

		Protected Overrides ReadOnly Property SendsContent() As Boolean
			Get
				Return False
			End Get
		End Property

	End Class
End Namespace
