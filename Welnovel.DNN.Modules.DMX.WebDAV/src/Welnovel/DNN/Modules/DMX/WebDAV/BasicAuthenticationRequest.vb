Imports DotNetNuke.Common
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Text

Namespace Welnovel.DNN.Modules.DMX.WebDAV
	''' <summary>
	''' Parses a Basic Authorization header into a username and password and keeps the HTTP verb
	''' alongside. The constructor does all the work; a header it cannot parse leaves both
	''' credentials as empty strings rather than throwing.
	''' </summary>
	Public Class BasicAuthenticationRequest

        Private _HttpMethod As String = ""

        Public Property HttpMethod As String
				Get
						Return _HttpMethod
				End Get
                Set(value As String)
                    _HttpMethod = value
                End Set
        End Property

        Public Sub New(ByVal authorizationHeader As String, ByVal httpMethod As String)
				MyBase.New()

				Me.HttpMethod = httpMethod

				' Takes the last whitespace-free token at the end of the header, so for "Basic
				' <token>" only the encoded credentials are kept, whatever the scheme word.
				Dim m As Match = Regex.Match(authorizationHeader, "[^\s]+\s*$")

				If m.Success Then
						Dim b64Encoded As String = m.Value.Trim()

						'get decoded auth string
						Dim authString As String = ""
						Try
								' Credentials are decoded as UTF-8; malformed Base64 is caught and
								' treated as no credentials.
								authString = Text.Encoding.UTF8.GetString(Convert.FromBase64String(b64Encoded))
						Catch ex As FormatException
								authString = ""
						End Try

						'parse out username and password
						If authString.IndexOf(":"c) > 0 Then
								Username = authString.Substring(0, authString.IndexOf(":"c))
								Password = authString.Substring(authString.IndexOf(":"c) + 1)
						End If
				End If
        End Sub

        Private _Username As String = ""
        Public Property Username As String
				Get
						Return _Username
				End Get
                Set(value As String)
                    _Username = value
                End Set
        End Property

        Private _Password As String = ""
        Public Property Password As String
				Get
						Return _Password
				End Get
                Set(value As String)
                    _Password = value
                End Set
        End Property


    End Class
End Namespace
