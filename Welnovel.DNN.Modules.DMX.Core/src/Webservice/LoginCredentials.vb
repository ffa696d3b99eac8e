' SOAP header carrying a username, a password and a portal id. PortalId stays -1 unless the header
' supplies it.
Namespace Webservice
    Public Class LoginCredentials
        Inherits System.Web.Services.Protocols.SoapHeader
        Public Password As String
        Public Username As String
        Public PortalId As Integer = -1
    End Class
End Namespace
