' Declares one operation that writes output straight to an HTTP response for a portal, driven by
' name/value parameters. The portal settings and response are passed ByRef, so an implementation
' could replace the caller's references.
Imports System.Web

Imports Welnovel.DNN.Modules.DMX.Common

Imports DotNetNuke.Entities.Portals

Namespace Services.Scripts
    Public Interface IRunScript
        Sub RunCode(ByRef portalSettings As PortalSettings, ByRef output As HttpResponse, ByVal parameters As System.Collections.Specialized.NameValueCollection)
    End Interface
End Namespace
