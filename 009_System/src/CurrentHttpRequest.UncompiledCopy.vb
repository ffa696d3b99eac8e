Imports System.Web

''' <summary>
''' Holds no state: every property reads HttpContext.Current when called, so it only works on a
''' thread serving an ASP.NET request.
''' </summary>
Friend Class CurrentHttpRequest
    Inherits System.Web.WebDAV.Server.Request

#Region "Overridden Properties"
    Public Overrides ReadOnly Property ᜀ() As String
        Get
            Return HttpContext.Current.Request.ApplicationPath
        End Get
    End Property

    Public Overrides ReadOnly Property ᜃ() As System.Text.Encoding
        Get
            Return HttpContext.Current.Request.ContentEncoding
        End Get
    End Property

    Public Overrides ReadOnly Property ᜄ() As Long
        Get
            ' HttpRequest.ContentLength is an Integer, widened here to Long.
            Return HttpContext.Current.Request.ContentLength
        End Get
    End Property

    Public Overrides ReadOnly Property ᜇ() As String
        Get
            Return HttpContext.Current.Request.ContentType
        End Get
    End Property

    Public Overrides ReadOnly Property ᜁ() As System.Collections.Specialized.NameValueCollection
        Get
            Return HttpContext.Current.Request.Headers
        End Get
    End Property

    Public Overrides ReadOnly Property ᜆ() As String
        Get
            Return HttpContext.Current.Request.HttpMethod
        End Get
    End Property

    Public Overrides ReadOnly Property ᜂ() As System.IO.Stream
        Get
            ' This is the live request body, so reading it moves the position for every other
            ' reader.
            Return HttpContext.Current.Request.InputStream
        End Get
    End Property

    Public Overrides ReadOnly Property ᜅ() As System.Uri
        Get
            Return HttpContext.Current.Request.Url
        End Get
    End Property
#End Region

End Class
