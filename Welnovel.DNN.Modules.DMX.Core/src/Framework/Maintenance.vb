' Scheduled DMX maintenance that the DotNetNuke scheduler runs through DoWork. It works through
' every portal in stages: search maintenance and entry permission cleanup, removal of dead
' permissions, pruning of temporary and upload files, and archiving of old log files. It ends with
' folder size recalculation and database cleanup. Progress and errors go into one StringBuilder.
' Errors caught inside a portal's step are recorded and the loop moves on, while an exception
' escaping any stage marks the run failed and logs the text gathered so far.
Imports Welnovel.DNN.Modules.DMX.Data
Imports DotNetNuke.Services.Scheduling
Imports System.IO
Imports System.Text
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Common.Utilities
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Services
Imports Welnovel.DNN.Modules.DMX.Services.Search

Namespace Framework
Public Class Maintenance
    Inherits SchedulerClient

    ''' <summary>
    ''' The scheduler passes the history item here; DoWork later writes its success flag and log
    ''' note to it.
    ''' </summary>
    Sub New(ByVal objScheduleHistoryItem As ScheduleHistoryItem)
        MyBase.ScheduleHistoryItem = objScheduleHistoryItem
    End Sub

    Public Overrides Sub DoWork()
        Dim msg As New StringBuilder

        Try
            Dim pc As New DotNetNuke.Entities.Portals.PortalController

            msg.AppendLine("Cleaning entry permissions")
            For Each p As DotNetNuke.Entities.Portals.PortalInfo In pc.GetPortals
                ' The search provider's Maintenance result is appended as is. This call sits
                ' outside the inner Try, so an exception here ends the whole run.
                msg.AppendLine(SearchProvider.Instance(p.PortalID).Maintenance())
                Try
                    EntryPermissionController.EntryPermissionMaintenance(p.PortalID)
                Catch Exception As Exception
                    msg.AppendLine(String.Format("Error occurred cleaning entrypermissions in portal {0:d}: {1}, {2}", p.PortalID, Exception.Message, Exception.StackTrace))
                End Try
            Next

            msg.AppendLine("Removing dead permissions")
            DataProvider.Instance.RemoveDeadPermissions()

            msg.AppendLine("Cleaning temp folders")
            For Each p As DotNetNuke.Entities.Portals.PortalInfo In pc.GetPortals
                ' Temp directories
                Common.Globals.CleanTempDirectory(p.PortalID)

                ' temp files
                Dim tempfilename As String = "_temp_" & Format(Now, "yyyyMMdd")

                Try
                    ' Temporary files are deleted unless their names start with "_temp_" plus the
                    ' current day in yyyyMMdd form, so only files stamped with today survive. A
                    ' failed delete is recorded and the loop continues.
                    For Each file As String In System.IO.Directory.GetFiles(Paths.GetMappedPath(Paths.PathTypes.TemporaryFiles, p.PortalID), "*.*")
                        If Not Path.GetFileName(file).StartsWith(tempfilename) Then
                            Try
                                IO.File.Delete(file)
                            Catch Exception As Exception
                                msg.AppendLine(String.Format("Error occurred trying to delete old temp file '{0}' in portal {1:d}: {2}, {3}", file, p.PortalID, Exception.Message, Exception.StackTrace))
                            End Try
                        End If
                    Next

                    Dim si As New System.IO.DirectoryInfo(Paths.GetMappedPath(Paths.PathTypes.Upload, p.PortalID))
                    ' Files in the upload folder last written more than 12 hours before the run
                    ' are deleted.
                    Dim ThresholdDate As DateTime = Now.AddHours(-12)
                    For Each file As System.IO.FileInfo In si.GetFiles()
                        If file.LastWriteTime < ThresholdDate Then
                            Try
                                file.Delete()
                            Catch Exception As Exception
                                msg.AppendLine(String.Format("Error occurred trying to delete old temp file '{0}' in portal {1:d}: {2}, {3}", file.FullName, p.PortalID, Exception.Message, Exception.StackTrace))
                            End Try
                        End If
                    Next

                    ' SetLastVersionID shares the outer Try with the file clean-up, so it is
                    ' skipped for a portal whose folder listing threw.
                    DataProvider.Instance.SetLastVersionID(p.PortalID)
                Catch Exception As Exception
                    msg.AppendLine(String.Format("Error occurred in cleanup operations in portal {0:d}: {1}, {2}", p.PortalID, Exception.Message, Exception.StackTrace))
                End Try
            Next

            msg.AppendLine("Cleaning log files")
            Dim HostLogFolder As String = Paths.HostLogMapPath
            ' Log archiving is skipped entirely when the host log path equals c:\dmx\log
            ' (case-insensitive) or does not exist.
            If HostLogFolder.ToLower = "c:\dmx\log" OrElse Not Directory.Exists(HostLogFolder) Then
                ' do nothing. Maintenance routines don't work with unprotected log locations
            Else
                ' archive logs of past months
                Dim ThresholdDate As Date = Now.AddMonths(-1)
                Dim pattern As String = ThresholdDate.ToString("yyyy") & "-0?" & ThresholdDate.Month.ToString & "[^\d][^\\]*"
                ' Files whose names end with the current month in yyyy-MM form before the
                ' extension are kept. Every other .log, .txt and .resources file is gathered,
                ' except .resources files whose lower-cased path contains "logarchive-".
                Dim exclusion As String = Now.ToString("yyyy-MM")
                Dim files As New List(Of String)

                For Each file In Directory.GetFiles(HostLogFolder, "*.log")
                    If Not file.EndsWith(exclusion & ".log") Then
                        files.Add(file)
                    End If
                Next
                For Each file In Directory.GetFiles(HostLogFolder, "*.txt")
                    If Not file.EndsWith(exclusion & ".txt") Then
                        files.Add(file)
                    End If
                Next
                For Each file In Directory.GetFiles(HostLogFolder, "*.resources")
                    If Not file.EndsWith(exclusion & ".resources") And file.ToLower.IndexOf("logarchive-") < 0 Then
                        files.Add(file)
                    End If
                Next
                Dim archiveFolder As String = String.Concat(HostLogFolder, "/Archive/")
                If Not Directory.Exists(archiveFolder) Then Directory.CreateDirectory(archiveFolder)
                ' All gathered host files go into one archive in the Archive subfolder, named
                ' after the previous month (ThresholdDate as yyyy-MM) with a .resources extension.
                Compression.AddFilesToZip(String.Concat(archiveFolder, ThresholdDate.ToString("yyyy-MM"), ".resources"), files, True)

                ' The per-portal cutoff is day 1 of the previous month: a run in month 3 gives day
                ' 1 of month 2. Only .resources files created before it are archived.
                Dim oneMonthAgo As Date = DateSerial(ThresholdDate.Year, ThresholdDate.Month, 1)
                For Each p As DotNetNuke.Entities.Portals.PortalInfo In pc.GetPortals
                    Try
                        files = New List(Of String)
                        Dim di As New System.IO.DirectoryInfo(Paths.GetMappedPath(Paths.PathTypes.Log, p.PortalID))

                        For Each fi As FileInfo In di.GetFiles("*.resources")
                            If fi.CreationTime < oneMonthAgo Then
                                files.Add(fi.FullName)
                            End If
                        Next
                        archiveFolder = Path.Combine(di.FullName, "Archive")
                        If Not Directory.Exists(archiveFolder) Then Directory.CreateDirectory(archiveFolder)
                        Compression.AddFilesToZip(String.Concat(archiveFolder, "/", ThresholdDate.ToString("yyyy-MM"), ".resources"), files, True)
                    Catch ex As Exception
                        msg.AppendLine(String.Format("Error occurred cleaning log files in portal {0:d}: {1}, {2}", p.PortalID, ex.Message, ex.StackTrace))
                    End Try

                Next
            End If

            msg.AppendLine("Recalculating folder sizes")
            ' Folder size recalculation and database cleanup run once for the installation, after
            ' all the portal loops.
            DataProvider.Instance.ResetFolderSizes(-1)

            msg.AppendLine("Cleaning up DB")
            DataProvider.Instance.DBCleanup()

            SysInfo.Common.CheckHostExpiry(msg)

            ' Success is set only after every stage has finished; msg can still carry per-portal
            ' errors that were caught.
            ScheduleHistoryItem.Succeeded = True
            ScheduleHistoryItem.AddLogNote(msg.ToString)
        Catch exc As Exception
            ' The failure note leads with the exception and still includes the progress gathered
            ' so far. Errored and LogException then report it to the scheduler and the exception
            ' log.
            ScheduleHistoryItem.Succeeded = False

            ScheduleHistoryItem.AddLogNote("DMX Maintenance failed: " & exc.Message & "(" & exc.StackTrace & ")" & vbCrLf & msg.ToString)
            Errored(exc)

            DotNetNuke.Services.Exceptions.Exceptions.LogException(exc)
        End Try
    End Sub

End Class
End Namespace
