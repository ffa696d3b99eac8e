Imports System.Web

Namespace System.Web.WebDAV.Server
	''' <summary>
	''' Interface to provide framework for incorporating WebDAV into the non-Asp.Net world.
	''' </summary>
	Public Interface IResponse

#Region "Status Line"
		''' <summary>
		''' Set/Get the status code of the server response
		''' </summary>
		Property StatusCode() As Integer
		''' <summary>
		''' What is the message associated with the status code
		''' </summary>
		WriteOnly Property StatusDescription() As String
#End Region

#Region "ContentStuff"
		' Let n be the length of the entity should be sent in bytes
		' To set the type using default charset, just assign ContentType='image/gif' for example
		' To set the type and character set, you do it as follows:
		' ContentType
		'			= String.Concat("text/plain; charset=", <someName>.BodyName);
		' To set the stream encoding, you set the Encoding (get just returns internal value)
		WriteOnly Property ContentType() As String
		''' <summary>
		''' This property is write-only in this contract, so a value once set cannot be read back
		''' through IResponse.
		''' </summary>
		WriteOnly Property ContentEncoding() As Text.Encoding
		''' <summary>
		''' Length of the entity body in bytes.
		''' </summary>
		WriteOnly Property ContentLength() As Long
#End Region

		''' <summary>
		''' Returns the stream for writing the entity body of the server response
		''' </summary>
		ReadOnly Property OutputStream() As IO.Stream

		''' <summary> Write the headers </summary>
		''' <param name="name">The name of the HTTP header, such as "Content-Type".</param>
		''' <param name="value">The value of the HTTP header, such as "text/plain".</param>
		Sub AddHeader(ByVal name As String, ByVal value As String)
		''' <summary>
		''' Part of the contract every response implementation must supply. The handlers shown never
		''' call it.
		''' </summary>
		Sub Clear()
	End Interface
End Namespace
