Imports DotNetNuke.Common
Imports Welnovel.DNN.Modules.DMX.Common
Imports System.Text.RegularExpressions
Imports System.Collections.Specialized
Namespace Welnovel.DNN.Modules.DMX.WebDAV
	''' <summary>
	''' Parses a Digest Authorization header into its name=value parameters and exposes the ones the
	''' digest check needs. The username is kept both as sent and with any domain prefix removed.
	''' The realm is read as "portalId@portalName" so the portal id and name can be recovered
	''' lazily.
	''' </summary>
	Public Class DigestAuthenticationRequest

        Private _requestParams As NameValueCollection = New NameValueCollection()

        Private Property RequestParams As NameValueCollection
				Get
						Return _requestParams
				End Get
                Set(value As NameValueCollection)
                    _requestParams = value
                End Set
        End Property

        Private _rawUserName As String = Nothing

        Private _cleanUserName As String = Nothing

        Public ReadOnly Property CleanUsername As String
				Get
						Return _cleanUserName
				End Get
        End Property

        Public ReadOnly Property RawUsername As String
				Get
						Return _rawUserName
				End Get
        End Property

        Public ReadOnly Property Realm As String
				Get
						Return RequestParams("realm").StringOrEmpty()
				End Get
        End Property

        Public ReadOnly Property Nonce As String
				Get
						Return RequestParams("nonce").StringOrEmpty()
				End Get
        End Property

        Public ReadOnly Property CNonce As String
				Get
						Return RequestParams("cnonce").StringOrEmpty()
				End Get
        End Property

        Public ReadOnly Property Qop As String
				Get
						Return RequestParams("qop").StringOrEmpty()
				End Get
        End Property

        Public ReadOnly Property Nc As String
				Get
						Return RequestParams("nc").StringOrEmpty()
				End Get
        End Property

        Public ReadOnly Property Response As String
				Get
						Return RequestParams("response").StringOrEmpty()
				End Get
        End Property

        Public ReadOnly Property Uri As String
				Get
						Return RequestParams("uri").StringOrEmpty()
				End Get
        End Property

        Public Sub New(ByVal authorizationHeader As String, ByVal httpMethod As String)
				MyBase.New()

				' Each match is one parameter: a quoted value runs to the next quote and an
				' unquoted one to the next comma, so `username="bob", nc=00000001` gives
				' username=bob and nc=00000001; the collection joins a repeated name's values with
				' commas.
				For Each m As Match In Regex.Matches(authorizationHeader, "\s?(?'name'\w+)=(""(?'value'[^""]+)""|(?'value'[^,]+))")
						RequestParams.Add(m.Groups("name").Value, m.Groups("value").Value)
				Next

				Me.HttpMethod = httpMethod

				' VB strings have no escape sequences, so this collapses each doubled backslash
				' into a single one.
				_rawUserName = RequestParams("username").StringOrEmpty().Replace("\\", "\")
				_cleanUserName = _rawUserName
				' Keeps the text after the last backslash: in "DOMAIN\bob" it sits at index 6, and
				' the 1-based Mid from position 8 gives "bob"; a backslash at index 0 leaves the
				' name unchanged.
				If _cleanUserName.LastIndexOf("\") > 0 Then
						_cleanUserName = Mid(_cleanUserName, _cleanUserName.LastIndexOf("\") + 2)
				End If

        End Sub

        Private _portalName As String = Nothing

		'''<summary>Stores the resolved portal name, only set if we got it out of the digest.</summary>
        Public Property PortalName As String
				Get
						If _portalName Is Nothing Then
								' Text after the first "@": realm "0@My Site" gives "My Site";
								' with no "@" IndexOf is -1 and Mid starts at 1, so the whole
								' realm is used.
								_portalName = Mid(Realm, Realm.IndexOf("@") + 2)
						End If
						Return _portalName
				End Get
                Set(value As String)
                    _portalName = value
                End Set
        End Property

        Private _portalId As Integer = -1

		'''<summary>Stores the recovered portalId.  Just like portal name, we only set
		'''this is the default portal wasn't being used.</summary>
        Public Property PortalId As Integer
				Get
						If _portalId = -1 Then
								Try
										' Text before the first "@" is parsed as an integer, so
										' "0@My Site" gives 0. A missing "@" or a non-numeric
										' prefix is swallowed and leaves -1, so the parse is
										' retried on each read.
										_portalId = Integer.Parse(Left(Realm, Realm.IndexOf("@")))
								Catch
								End Try
						End If
						Return _portalId
				End Get
                Set(value As Integer)
                    _portalId = value
                End Set
        End Property

        Private _HttpMethod As String = ""
        Public Property HttpMethod As String
				Get
						Return _HttpMethod
				End Get
                Set(value As String)
                    _HttpMethod = value
                End Set
        End Property


    End Class
End Namespace
