' Collects ItemResponse entries, one per item path, under a fixed 207 Multistatus status.
' Responses copies the untyped list into a new ItemResponse array in insertion order.
Namespace System.Web.WebDAV.Server.Response
	''' <summary> A multistatus result holding one response per item. </summary>
	Public Class MultistatusResponse
		Inherits WebDAVResponse

		Private m_responses As ArrayList

		Public Sub New()
			MyBase.New(207, "Multistatus")
			m_responses = New ArrayList
		End Sub

		Public Sub AddResponses(ByVal ParamArray r As ItemResponse())
			m_responses.AddRange(r)
		End Sub

		Public ReadOnly Property Responses() As ItemResponse()
			Get
				Return DirectCast(m_responses.ToArray(GetType(ItemResponse)), ItemResponse())
			End Get
		End Property
	End Class
End Namespace
