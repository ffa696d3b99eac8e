Namespace System.Web.WebDAV.Server.Response
	''' <summary> The result of a WebDAV operation: an HTTP status code and its description. </summary>
	Public Class WebDAVResponse
		Protected m_code As Integer
		Protected m_description As String

		Public Sub New(ByVal code As Integer, ByVal description As String)
			m_code = code
			m_description = description
		End Sub

		Public ReadOnly Property Code() As Integer
			Get
				Return m_code
			End Get
		End Property

		Public ReadOnly Property Description() As String
			Get
				Return m_description
			End Get
		End Property

		''' <summary>
		''' Any 2xx code counts as success, for example 207 \ 100 = 2.
		''' </summary>
		Public ReadOnly Property IsSuccess() As Boolean
			Get
				Return m_code \ 100 = 2
			End Get
		End Property
	End Class
End Namespace
