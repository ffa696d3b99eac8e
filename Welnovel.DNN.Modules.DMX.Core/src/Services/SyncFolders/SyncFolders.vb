' Finds the sync-folder collection entries of a portal whose lock has expired, locks each one for
' twelve hours, runs a SyncFolderSynchronizer over the entry's original file path, and then
' unlocks it. RunCode does this for one portal and writes HTML progress to an HttpResponse.
' SyncFolderTask does the same for every portal as a scheduled job, collecting text in a
' StringBuilder and recording each finished run with AddLog, so the next run starts from
' GetLastActionEvent. SyncFolderAttSettings parses the entry's "resolution|date" setting string,
' which both paths hand to the synchronizer. Both paths lock before syncing and unlock afterwards
' or on an exception.
Imports System.IO
Imports System.Text
Imports Welnovel.DNN.Modules.DMX.Common.Globals
Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports Welnovel.DNN.Modules.DMX.Common.Windows.FileHandling
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Services.Logging.SimpleLogger
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Services.Scheduling
Imports System.Web

Namespace Services.SyncFolders
	Public Class SyncFolders

		Public Shared Sub RunCode(ByRef PortalSettings As DotNetNuke.Entities.Portals.PortalSettings, ByRef output As HttpResponse, parameters As Specialized.NameValueCollection)
			Dim synctime As Date = Now
			' The default window starts one year back. It is kept whenever the "months" parameter
			' is missing or not an integer, because Integer.Parse then throws and the catch
			' swallows the error.
			Dim synckeepdate As Date = Now.AddYears(-1)


			Try
				' The months value is added, so it must be negative to look back. For example,
				' "-3" starts the window three months before now.
				synckeepdate = Now.AddMonths(Integer.Parse(parameters("months")))
			Catch ex As Exception

			End Try

			' The reader stays open while every folder is synced, so each synchronizer runs inside
			' this loop.
			Using dr As IDataReader = DataProvider.Instance.GetEntriesByPortal(PortalSettings.PortalId, -1, True, -1, False, False, False, False, False, False, "", "WHERE EntryType='Collection.SyncFolder' AND LockedUntil<GETDATE()", "")
				Do While dr.Read()
					Dim entryid As Integer = dr("EntryId")
					Try
						Dim entry As EntryInfo = EntriesController.GetEntry(PortalSettings.PortalId, entryid)
						Dim syncSblingsInfo As New SyncFolderAttSettings(entry.Entry)
						Dim syncfolder = entry.OriginalFileName
						Dim sttitle = HttpUtility.HtmlEncode(entry.Title)
						' The entry is re-read before this check, so one locked after the query
						' ran is skipped without any output.
						If Not entry.IsLocked Then
							' The twelve-hour lock pushes LockedUntil past GETDATE(), which keeps
							' concurrent runs from selecting this folder through the query's
							' filter.
							EntriesController.LockEntry(PortalSettings.PortalId, PortalSettings.AdministratorId, entryid, New TimeSpan(12, 0, 0))
							output.Write(String.Format("<p>Checking '{0}' on portal {1}</p>" & vbCrLf, sttitle, PortalSettings.PortalId, synckeepdate, synctime))

							Dim sync As New SyncFolderSynchronizer(PortalSettings.PortalId, PortalSettings.AdministratorId, synckeepdate, synctime, syncSblingsInfo)
							sync.Verbose = True
							sync.HttpStream = output
							sync.Run(syncfolder, entryid, True)
							output.Write("<p>")
							output.Write("</p>")
							' Both ends of the window are written in UTC with the "u" sortable
							' format. The end comes from sync.SyncTo rather than from synctime.
							output.Write(String.Format("<p>Finished checking '{0}' on portal {1} from {2:u} to {3:u}</p>" & vbCrLf, sttitle, PortalSettings.PortalId, synckeepdate.ToUniversalTime, sync.SyncTo.ToUniversalTime))
							EntriesController.UnlockEntry(PortalSettings.PortalId, PortalSettings.AdministratorId, True, entryid)
						End If
					Catch ex As Exception
						' Unlocking here stops a failing folder from staying locked for the full
						' twelve hours. This path writes no "Synchronize" log entry, unlike the
						' scheduled task.
						EntriesController.UnlockEntry(PortalSettings.PortalId, PortalSettings.AdministratorId, True, entryid)
						output.Write(String.Format("<p>Failed folder sync. Message: {0}, Trace: {1}</p>" & vbCrLf, ex.Message, ex.StackTrace))
					End Try
				Loop
			End Using

		End Sub

		''' <summary>
		''' Takes the text before the first "|" of the setting string, or the whole string if there
		''' is none, and looks up "opt" plus that text in the SyncFolderAtts resources. For example,
		''' "Import|..." looks up "optImport". Entries of any other type return "".
		''' </summary>
		Public Shared Function GetSyncResolution(ByVal entry As EntryInfo) As String
			If entry.EntryType = SyncFolderAttSettings.SyncFolderType Then
				Dim delim = entry.Entry.IndexOf("|")

				If delim = -1 Then
					delim = Len(entry.Entry)
				End If
				Return DotNetNuke.Services.Localization.Localization.GetString("opt" & Left(entry.Entry, delim), "DesktopModules/Welnovel/DMX/Controls/App_LocalResources/SyncFolderAtts")
			End If
			Return ""
		End Function


	End Class

	Public Class SyncFolderTask
		Inherits SchedulerClient

		''' <summary>
		''' Text collects across all portals and is written to the schedule history only once, at
		''' the end of DoWork.
		''' </summary>
		Private Log As New StringBuilder

		Public Sub New(objScheduleHistoryItem As ScheduleHistoryItem)
			MyBase.ScheduleHistoryItem = objScheduleHistoryItem
		End Sub

		Public Overrides Sub DoWork()

			Try

				Progressing()

				Logging.LoggingController.LogMessage(-1, LogApplications.SYNC, Nothing, Level.Info, "Synchronization Start.")

				Dim synctime As Date = Now

				' Synchronizing all Portals

				Dim pc As New PortalController
				For Each portal As PortalInfo In pc.GetPortals
					' IDs are gathered first and the reader is closed before any folder is synced,
					' so no reader is open during the long sync work.
					Dim folders As New List(Of Integer)

					' Synchronizing: Folders
					Using dr As IDataReader = DataProvider.Instance.GetEntriesByPortal(portal.PortalID, -1, True, -1, False, False, False, False, False, False, "", "WHERE EntryType='Collection.SyncFolder' AND LockedUntil<GETDATE()", "")
						Do While dr.Read()
							Dim entryid As Integer = dr("EntryId")
							folders.Add(dr("EntryId"))
						Loop
					End Using
					For Each entryid In folders
						Logging.LoggingController.LogMessage(portal.PortalID, LogApplications.SYNC, Nothing, Level.Info, "Checking SyncFolder {0}.", entryid)
						Try
							Dim entry As EntryInfo = EntriesController.GetEntry(portal.PortalID, entryid)
							Dim syncSblingsInfo As New SyncFolderAttSettings(entry.Entry)
							Dim syncfolder = entry.OriginalFileName
							' A missing path is only noted in the log. The entry is neither locked
							' nor synced.
							If LongPathDirectory.Exists(syncfolder) Then
								Dim sttitle = entry.Title
								If Not entry.IsLocked Then
									Logging.LoggingController.LogMessage(portal.PortalID, LogApplications.SYNC, Nothing, Level.Info, "Locking SyncFolder {0}.", entryid)
									EntriesController.LockEntry(portal.PortalID, portal.AdministratorId, entryid, New TimeSpan(12, 0, 0))
									' The window starts at the last "Synchronize" action for this
									' entry. AddLog below stores sync.SyncTo as that action, so
									' the next run continues where this one ended.
									Dim synckeepdate As Date = DataProvider.Instance.GetLastActionEvent(entryid, "Synchronize")
									Log.AppendFormat("Checking '{0}' on portal {1}", sttitle, portal.PortalID, synckeepdate, synctime)
									Logging.LoggingController.LogMessage(portal.PortalID, LogApplications.SYNC, Nothing, Level.Info, "Checking '{0}' (ID {1}) between {2:u} and {3:u}", sttitle, entryid, synckeepdate, synctime)

									Dim sync As New SyncFolderSynchronizer(portal.PortalID, portal.AdministratorId, synckeepdate, synctime, syncSblingsInfo)
									' Detailed synchronizer output is produced only when the host
									' runs in debug mode.
									sync.Verbose = HostSettings.GetHostSettings().Debug
									sync.Run(syncfolder, entryid, True)
									Log.AppendFormat("Finished checking '{0}' on portal {1} from {2:u} to {3:u}" & vbCrLf, sttitle, portal.PortalID, synckeepdate, sync.SyncTo)
									Logging.LoggingController.LogMessage(portal.PortalID, LogApplications.SYNC, Nothing, Level.Info, "Finished checking '{0}' on portal {1} from {2:u} to {3:u}", sttitle, portal.PortalID, synckeepdate, sync.SyncTo.ToUniversalTime)

									DataProvider.Instance.AddLog(portal.PortalID, "Synchronize", sync.SyncTo, entryid, portal.AdministratorId)
									Logging.LoggingController.LogMessage(portal.PortalID, LogApplications.SYNC, Nothing, Level.Info, "Unlocking SyncFolder {0}.", entryid)
									EntriesController.UnlockEntry(portal.PortalID, portal.AdministratorId, True, entryid)
									' The synchronizer's own log is appended after the unlock, so
									' it follows this folder's "Finished" line.
									Log.Append(sync.Log.ToString)
								End If
							Else
								Log.AppendFormat("Path '{0}' from SyncFolder ID {1} not found" & vbCrLf, syncfolder, entryid)
							End If
						Catch ex As Exception
							Logging.LoggingController.LogMessage(portal.PortalID, LogApplications.SYNC, Nothing, Level.Info, "Unlocking SyncFolder {0}.", entryid)
							EntriesController.UnlockEntry(portal.PortalID, portal.AdministratorId, True, entryid)
							Log.AppendFormat("Failed folder sync. Message: {0}, Trace: {1}" & vbCrLf, ex.Message, ex.StackTrace)
							Logging.LoggingController.LogMessage(portal.PortalID, LogApplications.SYNC, ex, Level.Error, "Failed folder sync.")
						End Try
					Next

				Next

				' The log is HTML-encoded, and its line breaks become <br /> so they display in
				' the schedule history.
				ScheduleHistoryItem.AddLogNote(HttpUtility.HtmlEncode(Log.ToString()).Replace(vbCrLf, "<br />"))
				ScheduleHistoryItem.Succeeded = True

			Catch exc As Exception
				' This catch only sees errors outside the per-folder handler, such as failures
				' while reading portals. The run is then marked failed, and the exception goes to
				' the scheduler and to DNN's exception log.
				ScheduleHistoryItem.AddLogNote(String.Concat(HttpUtility.HtmlEncode(Log.ToString()), vbCrLf & "Synchronizing folders failed: ", exc.Message, "(", exc.StackTrace, ")" & vbCrLf))
				Logging.LoggingController.LogMessage(-1, LogApplications.SYNC, exc, Level.Error, "Synchronization task failed.")
				ScheduleHistoryItem.Succeeded = False
				Errored(exc)
				Exceptions.LogException(exc)
			End Try
		End Sub
	End Class

	''' <summary>
	''' Holds a sync folder's conflict resolution and last-sync date, as parsed from and written
	''' back to the entry's setting string.
	''' </summary>
	Public Class SyncFolderAttSettings

		Public Enum SyncFolderResolution
			SourceLeading
			DMXLeading
			NoResolution
			CopyBothWays
			Import
			Export
		End Enum
		''' <summary>
		''' Matches the EntryType literal in both queries that select folders to sync.
		''' </summary>
		Public Const SyncFolderType As String = "Collection.SyncFolder"

		''' <summary>
		''' These defaults, Import and the construction time, remain whenever the setting string
		''' lacks a part or a part fails to parse.
		''' </summary>
		Private _syncResolution As SyncFolderResolution = SyncFolderResolution.Import
		Private _lastSync As Date = Now

		Public Property SyncResolution() As SyncFolderResolution
			Get
				Return _syncResolution
			End Get
			Set(ByVal value As SyncFolderResolution)
				_syncResolution = value
			End Set
		End Property
		Public Property LastSync() As Date
			Get
				Return _lastSync
			End Get
			Set(ByVal value As Date)
				_lastSync = value
			End Set
		End Property

		''' <summary>
		''' Split always returns at least one element, so an empty string gives one empty part.
		''' Enum.Parse rejects that part, and Import remains.
		''' </summary>
		Public Sub New(ByVal settingString As String)
			Dim settings As String() = settingString.Split("|"c)

			If settings.Length > 0 Then
				Try
					' The first part must be an enum member name, such as "DMXLeading", or the
					' numeric value of a member.
					_syncResolution = [Enum].Parse(GetType(SyncFolderResolution), settings(0))
				Catch
				End Try
			End If
			If settings.Length > 1 Then
				Try
					' The second part must be in the format DateDeserialize reads. Any parse error
					' leaves LastSync at the construction time.
					_lastSync = DateDeserialize(settings(1))
				Catch
				End Try
			End If
		End Sub

		''' <summary>
		''' Writes the same "resolution|date" form the constructor reads, so a value round-trips.
		''' For example, SourceLeading gives "SourceLeading|" followed by the serialized LastSync.
		''' </summary>
		Public Overrides Function ToString() As String
			Return _syncResolution.ToString & "|" & DateSerialize(LastSync)
		End Function
	End Class

End Namespace
