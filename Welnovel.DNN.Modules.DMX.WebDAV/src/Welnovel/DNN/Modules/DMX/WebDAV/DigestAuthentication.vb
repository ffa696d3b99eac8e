Imports DotNetNuke.Security
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Framework
Imports DotNetNuke.Security.Membership
Imports DotNetNuke.Common
Imports System
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports System.Web.Security
Imports DotNetNuke.Security.Roles
Imports System.Linq
Imports partners.Framework.Logger
Namespace Welnovel.DNN.Modules.DMX.WebDAV
	''' <summary>
	''' Verifies an HTTP Digest response for one parsed request as soon as it is constructed. It
	''' first checks that the nonce unprotects under this server's machine key and has not expired.
	''' It then finds the DNN user, retrieves the stored password, recomputes the expected response
	''' with MD5 and compares it with the client's value. A match logs the user in, places the
	''' UserInfo in the request items and builds a principal with the user's role names; IsValid and
	''' IsNonceStale report which case happened. CreateNewNonce issues the time-limited, protected
	''' nonces this check accepts.
	''' </summary>
	Public Class DigestAuthentication

        ''' <summary>
        ''' All hashing shares one MD5 instance; calls lock it because a hash algorithm instance
        ''' must not be used concurrently.
        ''' </summary>
        Private Shared md5 As MD5 = New MD5CryptoServiceProvider()

        'Purpose under which nonce values are protected with the machine key
        Private Const NoncePurpose As String = "WebDAV.DigestNonce"

        Private _hashedDigest As String = Nothing

        'Symbols to trim from request string
        Private trimSymbols As Char() = {" "c, """"c}

        Public Property Request As DigestAuthenticationRequest = Nothing

        Private _IsValid As Boolean = False
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _IsValid
            End Get
        End Property

        Private _IsNonceStale As Boolean = False
        Public ReadOnly Property IsNonceStale As Boolean
            Get
                Return _IsNonceStale
            End Get
        End Property

        Public Property User As System.Security.Principal.IPrincipal = Nothing

        Public Sub New(ByVal request As DigestAuthenticationRequest)
				MyBase.New()
				Me._Request = request
				AuthenticateRequest()

        End Sub

        Private Sub AuthenticateRequest()
				Dim roles As String() = Nothing

				' A nonce that fails to unprotect or parse, or has passed its expiry, counts as
				' stale; the method stops before any user lookup, so IsValid stays False and
				' IsNonceStale separates an expired nonce from bad credentials.
				_IsNonceStale = Not IsNonceValid(_Request.Nonce)
				If IsNonceStale Then
						Exit Sub
				End If


				'choose which username to authenticate with
				Dim user As UserInfo = UserController.GetUserByName(Request.PortalId, Request.CleanUsername)
				If user Is Nothing Then
						user = UserController.GetUserByName(Request.PortalId, Request.RawUsername)
				End If

				'validate user if they exist and we can retrieve their password
				If user IsNot Nothing Then
						' Digest needs the plain password to rebuild the response, so if the
						' membership provider does not allow password retrieval, every digest
						' login fails.
						If MembershipProviderConfig.PasswordRetrievalEnabled Then
								Try
										user.Membership.Password = UserController.GetPassword(user, "")
										' Ordinal comparison of the client response with the
										' recomputed one; a mismatch, or any exception while
										' fetching the password, rejects the user.
										If String.CompareOrdinal(_Request.Response, Me.HashedDigest(user.Membership.Password)) <> 0 Then
												user = Nothing
										End If
								Catch ex As Exception
										user = Nothing
								End Try
						Else
								user = Nothing
						End If
				End If

				'Get the current user 
				If user IsNot Nothing Then
						Me.LoginUser(user)
						HttpContext.Current.Items("UserInfo") = user

						Dim objRoleProvider As RoleProvider
						Dim objUserRoles As IList(Of UserRoleInfo)
						objRoleProvider = RoleProvider.Instance()
						objUserRoles = objRoleProvider.GetUserRoles(user, True)

						roles = objUserRoles.Select(Function(u) u.RoleName).ToArray()

						_IsValid = True
						' The identity is named from the current-user service after the UserInfo
						' is stored in the request items, with authentication type "digest".
						_User = New System.Security.Principal.GenericPrincipal(New System.Security.Principal.GenericIdentity(ServiceLocator(Of IUserController, UserController).Instance.GetCurrentUserInfo().Username, "digest"), roles)

				End If
        End Sub

		'Log in with the provided user
        Private Function LoginUser(ByVal objUser As UserInfo) As Boolean
            Dim Bypass As Boolean
            Dim ipAddress As String = ""
            If Not HttpContext.Current.Request.UserHostAddress Is Nothing Then
                ipAddress = HttpContext.Current.Request.UserHostAddress
            End If
            UserController.UserLogin(_Request.PortalId, objUser, _Request.PortalName, ipAddress, False)
				Return Bypass
        End Function


		'''<summary>Performs the hash of a delimited list of args.</summary>
		'''<seealso cref="CreateMD5HashBinHex" />
        Private Function Hash(ByVal ParamArray args As String()) As String
				' Joins the arguments with colons before hashing, so Hash("a", "b") digests the
				' string "a:b".
				Return CreateMD5HashBinHex(String.Join(":", args))
        End Function

       
		'''<summary>Computes the hashed digest given the current request and a user password.</summary>
        Private Function HashedDigest(ByVal password As String) As String
				' HA1 covers the username as sent (after backslash collapsing), the realm and the
				' password, which is the value the client hashed.
				Dim ha1 As String = Hash(_Request.RawUsername, _Request.Realm, password)
				Return HashedDigestFromHa1(ha1)
        End Function

		'''<summary>Computes the hashed digest given the current request and a precomputed ha1.</summary>
        Private Function HashedDigestFromHa1(ByVal ha1 As String) As String
				' HA2 covers the verb and the uri parameter from the header, not the request URL;
				' the value is written to the debug log.
				Dim ha2 As String = Hash(_Request.HttpMethod, _Request.Uri)
				FileLogger.WriteMessage(LogLevel.Debug, ha2)

				Dim digest As String
				' When qop is present, the response also binds the nonce count and the client
				' nonce; otherwise only the nonce ties HA1 to HA2.
				If Not _Request.Qop Is Nothing Then
						digest = Hash(ha1, _Request.Nonce, _Request.Nc, _Request.CNonce, _Request.Qop, ha2)
				Else
						digest = Hash(ha1, _Request.Nonce, ha2)
				End If

				Return digest
        End Function


		'''<summary>Computes the MD5 hash of the passed string and returns the binhex version.</summary>
        Private Shared Function CreateMD5HashBinHex(ByVal val As String) As String
				'unicode -> bytes
				Dim hashBytes As Byte()
				Dim binHex As String
				FileLogger.WriteMessage(LogLevel.Debug, String.Format("Creating Hash for a value of {0} characters", val.Length))
				FileLogger.WriteMessage(LogLevel.Debug, String.Format("Back and forth: {0} characters", Text.Encoding.Default.GetString(Text.Encoding.Default.GetBytes(val)).Length))

				'compute the md5 hash
				SyncLock md5
					hashBytes = md5.ComputeHash(Text.Encoding.Default.GetBytes(val))
				End SyncLock

				'bytes -> binhex
				binHex = ""
				' MD5 always yields 16 bytes, and each is written as two lowercase hex digits,
				' giving a 32-character string.
				For i As Integer = 0 To 16 - 1
						binHex = binHex + String.Format("{0:x02}", hashBytes(i))
				Next

				Return binHex

        End Function


		'''<summary>Determines whether a given nonce is still valid (has not expired).</summary>
        Private Shared Function IsNonceValid(ByVal nonce As String) As Boolean
				Dim nonce64 As String
				Dim rawNonce As Byte()
				Dim expirationDateString As String
				Dim expirationDate As DateTime
				Dim paddingLength As Integer

				' Restores the Base64 padding that CreateNewNonce trims. A 22-character nonce
				' gives 22 mod 4 = 2, so two "=" are added for 24 characters; a length already
				' divisible by 4 gets none.
				paddingLength = (nonce.Length Mod 4)
				If paddingLength > 0 Then
						paddingLength = 4 - paddingLength
				End If
				nonce64 = nonce.PadRight(nonce.Length + paddingLength, "="c)

				'convert nonce into dateTime
				Try
						' Only data protected under the same purpose and machine key unprotects;
						' other input ends in one of the caught exceptions or a Nothing result.
						rawNonce = MachineKey.Unprotect(Convert.FromBase64String(nonce64), NoncePurpose)
						If rawNonce Is Nothing Then
								Return False
						End If
						expirationDateString = Text.Encoding.Default.GetString(rawNonce)
						expirationDate = DateTime.Parse(expirationDateString)
				Catch ex As FormatException
						'bad nonce
						Return False
				Catch ex As CryptographicException
						'bad nonce
						Return False
				Catch ex As ArgumentException
						'bad nonce
						Return False
				End Try

				Return (DateTime.Compare(DateTime.Now, expirationDate) <= 0)
		End Function

		'''<summary>Generates a new nonce value.</summary>
        Public Shared Function CreateNewNonce() As String
				Dim nonce As String
				Dim expirationDateString As String
				Dim expirationDate As DateTime

				' Nonces live one minute. The expiry is formatted with the current culture's
				' general pattern, and IsNonceValid parses it back with the current culture.
				expirationDate = DateTime.Now + TimeSpan.FromMinutes(1)
				expirationDateString = expirationDate.ToString("G")
				nonce = Convert.ToBase64String(MachineKey.Protect(Text.Encoding.Default.GetBytes(expirationDateString), NoncePurpose))
				nonce = nonce.TrimEnd("="c)
				Return nonce
        End Function

    End Class
End Namespace
