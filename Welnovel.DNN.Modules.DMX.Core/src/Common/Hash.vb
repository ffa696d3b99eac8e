Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Common

    ''' <summary>MD5 checksums as lower-case hex text, as stored in the entries' MD5Hash.</summary>
    Public Module Hash

        Public Function ComputeFileHash(ByVal fileName As String) As String
            Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                Return ComputeFileHash(fs)
            End Using
        End Function

        ''' <summary>Hashes the stream from its current position to its end.</summary>
        Public Function ComputeFileHash(ByVal stream As Stream) As String
            Using md5 As MD5 = MD5.Create()
                Return ToHex(md5.ComputeHash(stream))
            End Using
        End Function

        ''' <summary>The MD5 of the text's UTF-16 bytes.</summary>
        Public Function ComputeHash(ByVal data As String) As String
            Using md5 As MD5 = MD5.Create()
                Return ToHex(md5.ComputeHash(Encoding.Unicode.GetBytes(data)))
            End Using
        End Function

        Private Function ToHex(ByVal bytes As Byte()) As String
            Dim sb As New StringBuilder(bytes.Length * 2)
            For Each b As Byte In bytes
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString
        End Function

    End Module

End Namespace
