Imports System.Security.Cryptography
Imports System.Text

Namespace Services.Licensing

    ''' <summary>
    ''' Encrypts text for a receiver that holds the private key: RSA with the receiver's public key
    ''' (XML form), block by block, the result in Content as hex or base64 text.
    ''' </summary>
    Public Class Cryptographer

        Public Enum Algorithm
            RSA
        End Enum

        Public Enum EncodingType
            HEX
            BASE64
        End Enum

        Private ReadOnly _algorithm As Algorithm
        Private ReadOnly _key As String
        Private ReadOnly _encoding As EncodingType

        Public Sub New(ByVal algorithm As Algorithm, ByVal key As String, ByVal encoding As EncodingType)
            _algorithm = algorithm
            _key = key
            _encoding = encoding
        End Sub

        Public Property Content As String = ""

        ''' <summary>Encrypts the UTF-8 bytes of the text into Content; False when that fails.</summary>
        Public Function EncryptString(ByVal plainText As String) As Boolean
            Try
                Using rsa As New RSACryptoServiceProvider()
                    rsa.FromXmlString(_key)
                    Dim data As Byte() = Encoding.UTF8.GetBytes(plainText)
                    Dim blockSize As Integer = rsa.KeySize \ 8 - 11
                    Dim result As New List(Of Byte)
                    For offset As Integer = 0 To data.Length - 1 Step blockSize
                        Dim block(Math.Min(blockSize, data.Length - offset) - 1) As Byte
                        Array.Copy(data, offset, block, 0, block.Length)
                        result.AddRange(rsa.Encrypt(block, False))
                    Next
                    If _encoding = EncodingType.HEX Then
                        Content = BitConverter.ToString(result.ToArray).Replace("-", "")
                    Else
                        Content = Convert.ToBase64String(result.ToArray)
                    End If
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

End Namespace
