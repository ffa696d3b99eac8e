Namespace System.Web.WebDAV.Server.Response
	''' <summary> The response for a single item of a multistatus result. </summary>
	Public Class ItemResponse
		Private m_itemPath As String
		Private m_response As WebDAVResponse

		''' <summary>
		''' Pairs an item path with its status, one entry of a MultistatusResponse.
		''' </summary>
		Public Sub New(ByVal itemPath As String, ByVal response As WebDAVResponse)
			m_itemPath = itemPath
			m_response = response
		End Sub

		Public ReadOnly Property ItemPath() As String
			Get
				Return m_itemPath
			End Get
		End Property

		Public ReadOnly Property Response() As WebDAVResponse
			Get
				Return m_response
			End Get
		End Property
	End Class
End Namespace
