' Records log entries, stamped with the server's local time, through LogsController, and reads a
' portal's entries for a time span back from the data provider as LogInfo objects. The provider
' configuration for "dmxlogging" is loaded when an instance is created.
#Region " Namespaces "

Imports System
Imports System.Data
Imports System.Collections.Generic
Imports Welnovel.DNN.Modules.DMX.Business
Imports Welnovel.DNN.Modules.DMX.Data
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities

#End Region

''' <summary>
''' DNN logging implementation of LoggingProvider
''' </summary>
Public Class DNNLoggingProvider
	Inherits LoggingProvider

#Region " Private Members "

	Const ProviderType = "dmxlogging"
	Private _providerConfiguration As DotNetNuke.Framework.Providers.ProviderConfiguration = DotNetNuke.Framework.Providers.ProviderConfiguration.GetProviderConfiguration(ProviderType)

#End Region

#Region " Properties, Methods & Events "

	Public Overrides Function Log(ByVal PortalId As Integer, ByRef EntryId As Integer, ByVal UserId As Integer, ByVal Operation As String) As Integer
		Dim objLog As LogInfo = New LogInfo
		' Now is local server time rather than UTC, so the times given to GetLog should use the
		' same clock.
		objLog.Datime = Now
		objLog.EntId = EntryId
		objLog.Action = Operation
		objLog.UserId = UserId
		Return LogsController.AddLog(objLog)
	End Function

	Public Overrides Function GetLog(ByVal PortalId As Integer, ByVal startTime As DateTime, ByVal endTime As DateTime) As List(Of LogInfo)
		Dim lst As List(Of LogInfo) = New List(Of LogInfo)
		' Using closes the reader even if Fill throws; no matching rows yields an empty list, not
		' Nothing.
		Using dr As IDataReader = DataProvider.Instance().GetLogByTime(PortalId, startTime, endTime)
			Do While dr.Read()
				Dim info As LogInfo = New LogInfo
				info.Fill(dr)
				lst.Add(info)
			Loop
		End Using
		Return lst
	End Function


#End Region

End Class
