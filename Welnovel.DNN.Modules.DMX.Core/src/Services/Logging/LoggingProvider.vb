' Abstract audit-log provider with one concrete instance, created by reflection from a fixed type
' name when the class is first used. Instance hands that object to callers such as
' LoggingController.
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Framework
Imports DotNetNuke.Services.Cache
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Journal

Namespace Services.Logging
Public MustInherit Class LoggingProvider

    Private Shared objProvider As LoggingProvider = Nothing

#Region " Public Methods "

    Public MustOverride Function Log(PortalId As Integer, ByRef EntryId As Integer, UserId As Integer, Operation As String) As Integer
    Public MustOverride Function GetLog(PortalId As Integer, startTime As Date, endTime As Date) As List(Of LogInfo)

#End Region

#Region " Constructors "

    ''' <summary>
    ''' The shared constructor runs once per application domain, before any shared member is used,
    ''' so Instance never has to create the provider itself.
    ''' </summary>
    Shared Sub New()
        CreateProvider()
    End Sub

    Private Shared Sub CreateProvider()
        objProvider = CType(DotNetNuke.Framework.Reflection.CreateObject("Welnovel.DNN.Modules.DMX.Services.Logging.DefaultLoggingProvider, WELNOVEL.DNN.MODULES.DMX.CORE", ""), LoggingProvider)
    End Sub

    ''' <summary>
    ''' Protected, so only derived providers can be constructed.
    ''' </summary>
    Protected Sub New()
    End Sub

#End Region

    Public Shared Function Instance() As LoggingProvider
        Return objProvider
    End Function

End Class
End Namespace
