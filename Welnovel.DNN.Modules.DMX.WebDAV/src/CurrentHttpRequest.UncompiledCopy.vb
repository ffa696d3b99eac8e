' Presents the current ASP.NET request to the WebDAV server through its Request base type. Each
' property reads HttpContext.Current.Request when it is called and stores nothing, so the object
' has to be used on a thread that is serving an HTTP request.
Imports System.Web

Friend Class CurrentHttpRequest
    Inherits System.Web.WebDAV.Server.Request

#Region "Overridden Properties"
    Public Overrides ReadOnly Property ApplicationPath() As String
        Get
            Return HttpContext.Current.Request.ApplicationPath
        End Get
    End Property

    Public Overrides ReadOnly Property ContentEncoding() As System.Text.Encoding
        Get
            Return HttpContext.Current.Request.ContentEncoding
        End Get
    End Property

    ''' <summary>
    ''' The Integer length from the ASP.NET request is widened to the Long that the base type
    ''' declares.
    ''' </summary>
    Public Overrides ReadOnly Property ContentLength() As Long
        Get
            Return HttpContext.Current.Request.ContentLength
        End Get
    End Property

    Public Overrides ReadOnly Property ContentType() As String
        Get
            Return HttpContext.Current.Request.ContentType
        End Get
    End Property

    Public Overrides ReadOnly Property Headers() As System.Collections.Specialized.NameValueCollection
        Get
            Return HttpContext.Current.Request.Headers
        End Get
    End Property

    Public Overrides ReadOnly Property HttpMethod() As String
        Get
            Return HttpContext.Current.Request.HttpMethod
        End Get
    End Property

    ''' <summary>
    ''' Every call returns the request's one body stream, so data that has been read is not read
    ''' again.
    ''' </summary>
    Public Overrides ReadOnly Property InputStream() As System.IO.Stream
        Get
            Return HttpContext.Current.Request.InputStream
        End Get
    End Property

    Public Overrides ReadOnly Property Url() As System.Uri
        Get
            Return HttpContext.Current.Request.Url
        End Get
    End Property
#End Region

End Class
