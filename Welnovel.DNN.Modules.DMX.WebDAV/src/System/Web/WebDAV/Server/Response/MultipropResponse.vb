' Collects PropResponse entries under a 207 Multistatus status. The PROPPATCH handler groups them
' by code into propstat elements. Responses returns a new typed array in insertion order.
Namespace System.Web.WebDAV.Server.Response
	''' <summary> A multistatus result holding one response per property. </summary>
	Public Class MultipropResponse
		Inherits WebDAVResponse

		Private m_responses As ArrayList

		Public Sub New()
			MyBase.New(207, "Multistatus")
			m_responses = New ArrayList
		End Sub

		Public Sub AddResponses(ByVal ParamArray r As PropResponse())
			m_responses.AddRange(r)
		End Sub

		Public ReadOnly Property Responses() As PropResponse()
			Get
				Return DirectCast(m_responses.ToArray(GetType(PropResponse)), PropResponse())
			End Get
		End Property
	End Class
End Namespace
