Imports System.Web.WebDAV.Server.Response

Namespace Welnovel.DNN.Modules.DMX.WebDAV
Class AccessDeniedResponse
    Inherits System.Web.WebDAV.Server.Response.AccessDeniedResponse
    'Represents response on an access denied error

    Public Sub New()
        MyBase.New()

        ' 420 is a marker that AuthenticationModule rewrites into a 401 with a challenge.
        m_code = 420 'Previously 401 but needed to pick value not already used by Microsoft
    End Sub
End Class
End Namespace
