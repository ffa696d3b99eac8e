' Concrete subclasses supply the URL, headers and body stream of a request, and this base class
' derives lock tokens from those headers. GuidFromToken is shared by the If header parsing here
' and by callers that read a single token header.
Imports System.Collections.Specialized

Namespace System.Web.WebDAV.Server
	''' <summary> An incoming WebDAV request. </summary>
	Public MustInherit Class Request

		Public MustOverride ReadOnly Property Url() As Uri
		Public MustOverride ReadOnly Property ApplicationPath() As String
		Public MustOverride ReadOnly Property HttpMethod() As String
		Public MustOverride ReadOnly Property Headers() As NameValueCollection
		Public MustOverride ReadOnly Property ContentType() As String
		Public MustOverride ReadOnly Property ContentEncoding() As Text.Encoding
		Public MustOverride ReadOnly Property ContentLength() As Long
		Public MustOverride ReadOnly Property InputStream() As IO.Stream

		Protected Sub New()
		End Sub

		''' <summary> The lock tokens listed in the If header of the request. </summary>
		Public ReadOnly Property ClientLockTokens() As StringCollection
			Get
				' The If header is rescanned on every read of this property. Only the first <...>
				' inside each parenthesised list is taken, and a missing header gives an empty
				' collection.
				Dim tokens As New StringCollection
				Dim header As String = Headers("If")
				If header IsNot Nothing Then
					Dim pos As Integer = 0
					Do
						Dim endPos As Integer
						Dim token As String = ""
						pos = header.IndexOf("("c, pos)
						If pos = -1 Then
							Exit Do
						End If
						pos = header.IndexOf("<"c, pos + 1)
						If pos = -1 Then
							Exit Do
						End If
						endPos = header.IndexOf(">"c, pos + 1)
						Try
							token = GuidFromToken(header.Substring(pos, endPos - pos + 1))
						Catch
							' If extracting the token fails, that entry is skipped and the scan
							' resumes from the next "(".
							Continue Do
						End Try
						tokens.Add(token)
						pos = header.IndexOf(")"c, endPos + 1)
						If pos = -1 Then
							Exit Do
						End If
						pos += 1
					Loop
				End If
				Return tokens
			End Get
		End Property

		Friend Function GuidFromToken(ByVal s As String) As String
			Dim result As String
			' Returns the text between the first colon and the first ">", or to the end if there
			' is no ">". For example, "<opaquelocktoken:abc>" gives "abc". A null input throws.
			Dim colonPos As Integer = s.IndexOf(":"c)
			Dim closePos As Integer = s.IndexOf(">"c)
			If closePos = -1 Then
				result = s.Substring(colonPos + 1)
			Else
				result = s.Substring(colonPos + 1, closePos - colonPos - 1)
			End If
			Return result
		End Function
	End Class
End Namespace
