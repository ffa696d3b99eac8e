' Maps the WebDAV server's IResponse onto HttpContext.Current.Response, so it only works while a
' request is in progress. Every member writes straight through to the ASP.NET response except
' ContentLength, which is guarded by a per-instance flag. Clear is empty, so nothing already
' written or buffered is discarded when the server calls it.
Imports System
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.WebDAV.Server

Namespace Welnovel.DNN.Modules.DMX.WebDAV

    Class DavResponse
        Implements IResponse

        ''' <summary>
        ''' AppendHeader adds a header rather than replacing one, so setting the same name twice
        ''' sends it twice.
        ''' </summary>
        Public Sub AddHeader(ByVal name As String, ByVal value As String) Implements IResponse.AddHeader
            HttpContext.Current.Response.AppendHeader(name, value)
        End Sub

        Public Sub Clear() Implements IResponse.Clear
        End Sub

        Public WriteOnly Property ContentEncoding() As Encoding Implements IResponse.ContentEncoding
            Set(ByVal value As Encoding)
                HttpContext.Current.Response.ContentEncoding = value
            End Set
        End Property

        Public WriteOnly Property ContentType() As String Implements IResponse.ContentType
            Set(ByVal value As String)
                HttpContext.Current.Response.ContentType = value
            End Set
        End Property

        ''' <summary>
        ''' Ensures only the first ContentLength assignment on this instance emits a header. Setting
        ''' 1024 and then 2048 sends only "Content-Length: 1024".
        ''' </summary>
        Private SentContentLength As Boolean = False

        Public WriteOnly Property ContentLength() As Long Implements IResponse.ContentLength
            Set(ByVal value As Long)
                If Not SentContentLength Then
                    ' The "0" format writes the plain integer without group separators.
                    HttpContext.Current.Response.AppendHeader("Content-Length", value.ToString("0"))
                    SentContentLength = True
                End If
            End Set
        End Property

        Public ReadOnly Property OutputStream() As Stream Implements IResponse.OutputStream
            Get
                Return HttpContext.Current.Response.OutputStream
            End Get
        End Property

        Public Property StatusCode() As Integer Implements IResponse.StatusCode
            Get
                Return HttpContext.Current.Response.StatusCode
            End Get
            Set(ByVal value As Integer)
                HttpContext.Current.Response.StatusCode = value
            End Set
        End Property

        Public WriteOnly Property StatusDescription() As String Implements IResponse.StatusDescription
            Set(ByVal value As String)
                HttpContext.Current.Response.StatusDescription = value
            End Set
        End Property

    End Class

End Namespace
