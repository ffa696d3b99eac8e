Imports System.IO
Imports System.Net
Imports System.Text

Namespace Common

    ''' <summary>A GET, or a POST of form fields when any are added, to Url.</summary>
    Public Class WebRequest

        Public Enum PostModeType
            URLEncoded
        End Enum

        ''' <summary>
        ''' Fields added here are never cleared, so every later GetBinaryResponse call sends all of
        ''' them again, and a repeated key is sent once per call to AddPostdata.
        ''' </summary>
        Private ReadOnly _postData As New List(Of KeyValuePair(Of String, String))

        Public Property Url As String = ""
        Public Property PostMode As PostModeType = PostModeType.URLEncoded

        Public Sub AddPostdata(ByVal key As String, ByVal value As String)
            _postData.Add(New KeyValuePair(Of String, String)(key, value))
        End Sub

        ''' <summary>The response body as text.</summary>
        Public Function GetResponse() As String
            ' Passing Nothing sends only the added fields. Disposing the StreamReader also closes
            ' the response stream.
            Using s As Stream = GetBinaryResponse(Nothing)
                Using sr As New StreamReader(s)
                    Return sr.ReadToEnd
                End Using
            End Using
        End Function

        ''' <summary>
        ''' The response body as a stream; the given form fields are sent besides the added ones.
        ''' </summary>
        Public Function GetBinaryResponse(ByVal postData As Dictionary(Of String, String)) As Stream
            ' Copying into a new list keeps the per-call fields out of _postData, so they do not
            ' carry over into later requests.
            Dim fields As New List(Of KeyValuePair(Of String, String))(_postData)
            If postData IsNot Nothing Then fields.AddRange(postData)
            Dim request As HttpWebRequest = CType(System.Net.WebRequest.Create(Url), HttpWebRequest)
            ' With no fields at all, the request keeps its default GET method and no body is
            ' written.
            If fields.Count > 0 Then
                Dim body As New StringBuilder
                For Each field As KeyValuePair(Of String, String) In fields
                    If body.Length > 0 Then body.Append("&"c)
                    ' Example: fields ("a b", "1") and ("x", Nothing) become "a%20b=1&x=". The
                    ' escaped text is ASCII, so its UTF-8 byte count equals its length.
                    body.Append(Uri.EscapeDataString(field.Key)).Append("="c).Append(Uri.EscapeDataString(If(field.Value, "")))
                Next
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(body.ToString)
                request.Method = "POST"
                request.ContentType = "application/x-www-form-urlencoded"
                request.ContentLength = bytes.Length
                Using rs As Stream = request.GetRequestStream()
                    rs.Write(bytes, 0, bytes.Length)
                End Using
            End If
            ' The caller owns the returned stream and must dispose it.
            Return request.GetResponse().GetResponseStream()
        End Function

    End Class

End Namespace
