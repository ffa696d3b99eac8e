' Declares two operations that return XML strings: one for a portal and tab, and one for a user.
Imports Welnovel.DNN.Modules.DMX.Security

Namespace Framework
    Public Interface IRequestXml
        Function SettingsXml(ByVal PortalId As Integer, ByVal TabId As Integer) As String
        Function UserXml(ByVal User As DMXUser) As String
    End Interface
End Namespace
