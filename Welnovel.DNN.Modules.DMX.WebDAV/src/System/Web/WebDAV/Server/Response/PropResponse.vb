' Pairs a property's name and namespace with the status it received. The value is dropped because
' multistatus output writes each property as an empty element. Both strings are captured when the
' object is constructed.
Namespace System.Web.WebDAV.Server.Response
	''' <summary> The response for a single property of a multistatus result. </summary>
	Public Class PropResponse
		Private m_propName As String
		Private m_propNamespace As String
		Private m_response As WebDAVResponse

		Public Sub New(ByVal prop As [Property], ByVal response As WebDAVResponse)
			m_propName = prop.Name
			m_propNamespace = prop.Namespace
			m_response = response
		End Sub

		Public ReadOnly Property PropName() As String
			Get
				Return m_propName
			End Get
		End Property

		Public ReadOnly Property PropNamespace() As String
			Get
				Return m_propNamespace
			End Get
		End Property

		Public ReadOnly Property Response() As WebDAVResponse
			Get
				Return m_response
			End Get
		End Property
	End Class
End Namespace
