Imports System.Security.Cryptography.X509Certificates
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Common

Namespace Services.Licensing
    Public Class Common
        ''' <summary>
        ''' Loads a fixed DSA public key from XML and checks Signature against Data. It tries up to
        ''' four provider setups in turn and keeps the first that loads the key. A malformed base64
        ''' Signature throws to the caller, while a failed or throwing verification is logged and
        ''' returns False.
        ''' </summary>
        Public Shared Function VerifySignature(Data As String, Signature As String) As Boolean
            Const pubKey As String = "<DSAKeyValue><P>xiufDN+iwQCta8R9G81DNO+kqneeY9Wmzm9BlSrLBN44EGeDxztzQ9r1N+55VuQvBTSrSMviMjFQlQoxlLl7Ic7hRirfsd4818iiNuRP9d4OZqgKOubNflb5/gY7fTY9kO0AzvUPyLUMfCf+EmUXvPrUqdIHjJcxdsiSzEkOqFU=</P><Q>gheHLl0vjkIrMd5d8aLMPO+O92k=</Q><G>HC/WKXdyBMSTweQWvPqTB9gdWbZSSbmrettafpzDfQ5UP2uNviygF2VMaVDGtyZxtPt6zPVHXzZFYzRkgGu9wjAUnRh5GbQBCsEjCJ1PIRrQQrPebCRO52ymKXCPUeF8Q8Ct3D8DyJZC6XVv2UwOHe2wuvOfqHGlllhL4Llhl20=</G><Y>SfJ/+JGh8gDqvEAmc5vOAFPLjUYZvWIAHgBCTwFPsHylSZHdNd6rqYYNYPQEx/JLexbSR+WH+v7uEqAJiLQ1g37pRbUvx1nhHq3PcPKSRB67/NzcVPCBX+7YBF9zYt/LcylVQiFEol/NK7ETtmHuLzzrM+8EpRcmz8ARpt+y3fk=</Y><J>AAAAAYX3sPuGZgh0AL4hrL4ZUmR/ckPcHW8Lt+1r+c2osonL7Unqds5dHHKXgm/1FIzpcX4sD4BHS53hMpEDUapgSeky0GaleAuWUII52lRRSpDpf4viCL/XOIG4tIy94136KRJCBrMsDLg4QfNPNA==</J><Seed>PD06VPzU9aHBn4iSzYr7sF7ewOc=</Seed><PgenCounter>Dw==</PgenCounter></DSAKeyValue>"
            Dim DSA As System.Security.Cryptography.DSACryptoServiceProvider
            Try
                DSA = New System.Security.Cryptography.DSACryptoServiceProvider
                DSA.FromXmlString(pubKey)
            Catch ex As Exception
                DSA = Nothing
            End Try
            ' Each fallback runs only while every earlier setup has left DSA as Nothing. This one
            ' uses the machine key store instead of the user profile store.
            If DSA Is Nothing Then
                Try
                    Dim cp As New System.Security.Cryptography.CspParameters
                    cp.Flags = System.Security.Cryptography.CspProviderFlags.UseMachineKeyStore
                    DSA = New System.Security.Cryptography.DSACryptoServiceProvider(cp)
                    DSA.FromXmlString(pubKey)
                Catch ex As Exception
                    DSA = Nothing
                End Try
            End If

            If DSA Is Nothing Then
                Try
                    Dim cp As New System.Security.Cryptography.CspParameters
                    cp.Flags = System.Security.Cryptography.CspProviderFlags.UseDefaultKeyContainer
                    DSA = New System.Security.Cryptography.DSACryptoServiceProvider(cp)
                    DSA.FromXmlString(pubKey)
                Catch ex As Exception
                    DSA = Nothing
                End Try
            End If

            If DSA Is Nothing Then
                Try
                    Dim cp As New System.Security.Cryptography.CspParameters
                    cp.Flags = System.Security.Cryptography.CspProviderFlags.UseExistingKey
                    DSA = New System.Security.Cryptography.DSACryptoServiceProvider(cp)

                    DSA.FromXmlString(pubKey)
                Catch ex As Exception
                    DSA = Nothing
                End Try
            End If
            Dim SigByteArray() As Byte
            Dim DataByteArray() As Byte

            SigByteArray = Convert.FromBase64String(Signature)
            ' The signature covers not Data itself but the UTF-16 (Encoding.Unicode) bytes of the
            ' string Hash.ComputeHash returns for it, so the signer must sign exactly those bytes.
            DataByteArray = System.Text.Encoding.Unicode.GetBytes(Hash.ComputeHash(Data))

            Try
                ' DSACryptoServiceProvider.VerifyData hashes these bytes with SHA-1 before
                ' checking. If all four setups failed, DSA is Nothing here, the call throws, and
                ' the handler below turns that into a logged False.
                Return DSA.VerifyData(DataByteArray, SigByteArray)
            Catch ex As Exception
                LoggingController.LogMessage(ex, SimpleLogger.Level.Error, "VerifySignature Error")
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Encrypts with a fixed RSA public key through Cryptographer, which cuts the UTF-8 text
        ''' into blocks of KeySize/8 - 11 bytes, each becoming KeySize/8 encrypted bytes. For
        ''' example, with a 2048-bit key, 300 bytes make 2 blocks, which give 512 bytes and 1024 hex
        ''' characters.
        ''' </summary>
        Public Shared Function Encrypt(plainText As String) As String
            Const pubKey As String = "<RSAKeyValue><Modulus>wJbSKQJXqpsHypDqGnIRHB6lUM+S51JxIZkzUZEpj64TvehrZAQAhaa8aBGYZaa3K4BWD5psPbkUbSnZ2GWNUBxBECjItJRQ3tfFcQq7zImOk3rBdCgfTH8SAASZwTZtuNPG6asCiHZquNNaX6Oo4ROMm5wz079fUkYDZM8+VFU=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
            Dim Crypto As New Cryptographer(Cryptographer.Algorithm.RSA, pubKey, Cryptographer.EncodingType.HEX)
            If Crypto.EncryptString(plainText) Then
                Return Crypto.Content
            Else
                ' On failure the input comes back unchanged, so the result alone does not show
                ' whether encryption happened.
                Return plainText
            End If
        End Function
    End Class
End Namespace
