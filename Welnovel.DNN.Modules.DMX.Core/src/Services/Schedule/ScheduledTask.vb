Imports Welnovel.DNN.Modules.DMX.Services.Notification
Imports Welnovel.DNN.Modules.DMX.Services.Subscription
Imports DotNetNuke.Services.Scheduling
Imports DotNetNuke.Services.Exceptions
Imports System.Text

Namespace Services.Schedule

	Public Class ScheduledTask
		Inherits SchedulerClient
		''' <summary>
		''' Shared buffer that HarvestNotifications and SendNotifications both append to; its text
		''' becomes the history log note on success or on failure.
		''' </summary>
		Dim Log As New StringBuilder
		Public Sub New(ByVal objScheduleHistoryItem As ScheduleHistoryItem)
			ScheduleHistoryItem = objScheduleHistoryItem
		End Sub
		Public Overrides Sub DoWork()
			Try
				' notification that the event is progressing
				Progressing()
				' The four steps run in this fixed order, and whatever was logged before an
				' exception still reaches the history note.
				SubscriptionsController.RemoveOldUserSubscriptions
				NotificationController.HarvestNotifications(Log)
				NotificationController.RemoveOldUserNotifications
				NotificationController.SendNotifications(Log)
				ScheduleHistoryItem.AddLogNote(Log.ToString.Replace(vbCrLf, "<br />"))
				ScheduleHistoryItem.Succeeded = True
			Catch exc As Exception
				' On failure the log keeps its raw line breaks, unlike the success path, and the
				' exception goes both to the scheduler and to the exception log.
				ScheduleHistoryItem.AddLogNote(Log.ToString & vbCrLf & "Scheduled task failed: " + exc.Message + "(" + exc.StackTrace + ")")
				ScheduleHistoryItem.Succeeded = False
				Errored(exc)
				Exceptions.LogException(exc)
			End Try
		End Sub
	End Class

End Namespace
