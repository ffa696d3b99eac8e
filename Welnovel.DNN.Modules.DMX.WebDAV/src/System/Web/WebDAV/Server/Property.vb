' Holds one WebDAV property as plain name, namespace and value strings with no validation. The
' PROPPATCH handler fills all three from the request XML, while PropResponse copies only the name
' and namespace.
Namespace System.Web.WebDAV.Server
	''' <summary> A WebDAV property: its name, namespace and value. </summary>
	Public Class [Property]
		Private _name As String
		Private _namespace As String
		Private _value As String

		Public Sub New()
		End Sub

		Public Property [Namespace]() As String
			Get
				Return _namespace
			End Get
			Set(ByVal value As String)
				_namespace = value
			End Set
		End Property

		Public Property Name() As String
			Get
				Return _name
			End Get
			Set(ByVal value As String)
				_name = value
			End Set
		End Property

		Public Property Value() As String
			Get
				Return _value
			End Get
			Set(ByVal value As String)
				_value = value
			End Set
		End Property
	End Class
End Namespace
