' Adapts the current ASP.NET request to the WebDAV server's Request base class. It keeps no state:
' every property reads HttpContext.Current.Request at the moment it is called. It can therefore
' only be used on a thread that has a current HTTP context; otherwise HttpContext.Current is
' Nothing and any property access throws a NullReferenceException.
Imports System
Imports System.Collections.Specialized
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.WebDAV.Server

Namespace Welnovel.DNN.Modules.DMX.WebDAV

    Class DavRequest
        Inherits Request

        Public Overrides ReadOnly Property ApplicationPath() As String
            Get
                Return HttpContext.Current.Request.ApplicationPath
            End Get
        End Property

        Public Overrides ReadOnly Property ContentEncoding() As Encoding
            Get
                Return HttpContext.Current.Request.ContentEncoding
            End Get
        End Property

        Public Overrides ReadOnly Property ContentLength() As Long
            Get
                ' The framework's Integer length is widened to Long.
                Return HttpContext.Current.Request.ContentLength
            End Get
        End Property

        Public Overrides ReadOnly Property ContentType() As String
            Get
                Return HttpContext.Current.Request.ContentType
            End Get
        End Property

        Public Overrides ReadOnly Property Headers() As NameValueCollection
            Get
                Return HttpContext.Current.Request.Headers
            End Get
        End Property

        Public Overrides ReadOnly Property HttpMethod() As String
            Get
                Return HttpContext.Current.Request.HttpMethod
            End Get
        End Property

        Public Overrides ReadOnly Property InputStream() As Stream
            Get
                Return HttpContext.Current.Request.InputStream
            End Get
        End Property

        Public Overrides ReadOnly Property Url() As Uri
            Get
                Return HttpContext.Current.Request.Url
            End Get
        End Property

    End Class

End Namespace
