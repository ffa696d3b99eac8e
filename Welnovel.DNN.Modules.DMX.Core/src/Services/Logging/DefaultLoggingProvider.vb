' Records and reads back the module's audit log entries. Log builds a LogInfo stamped with the
' current local time and passes it to LogsController. GetLog streams the rows for one portal and
' time range from the data provider and hydrates each row into a LogInfo.
Imports Welnovel.DNN.Modules.DMX.Data
Imports DotNetNuke.Framework.Providers, System.IO

Namespace Services.Logging

    Public Class DefaultLoggingProvider
        Inherits LoggingProvider

#Region "Private Members"
        Private Const ProviderType As String = "dmxlogging"

        Private _providerConfiguration As ProviderConfiguration = ProviderConfiguration.GetProviderConfiguration(ProviderType)
#End Region
#Region "Constructors"
        Sub New()
        End Sub
#End Region
        Public Overrides Function Log(ByVal PortalId As Integer, ByRef EntryId As Integer, ByVal UserId As Integer, ByVal Operation As String) As Integer
            ' EntryId is passed ByRef but is only read here. The return value is whatever
            ' LogsController.AddLog returns for the new entry.
            Return LogsController.AddLog(New LogInfo() With {.PortalId = PortalId, .Datime = Now, .EntryId = EntryId, .Action = Operation, .UserId = UserId})
        End Function
        Public Overrides Function GetLog(PortalId As Integer, startTime As DateTime, endTime As DateTime) As List(Of LogInfo)
            Dim results As New List(Of LogInfo)
            ' The Using block closes the reader even if Fill throws partway through. With no
            ' matching rows, the result is an empty list rather than Nothing.
            Using dr As IDataReader = DataProvider.Instance().GetLogByTime(PortalId, startTime, endTime)
                Do While dr.Read
                    Dim objLog As New LogInfo
                    objLog.Fill(dr)
                    results.Add(objLog)
                Loop
            End Using
            Return results
        End Function
    End Class
End Namespace
