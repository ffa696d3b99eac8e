' Records audit entries through the pluggable logging provider, builds a cached table of log types
' localized per locale, and writes diagnostic text to monthly files under the host log folder.
' Audit calls go to LoggingProvider.Instance and, when the provider returns a log id, on to an
' audit email. Every LogMessage overload fills in defaults and ends in the five-argument version.
' That version keeps one SimpleLogger per application name in a shared dictionary guarded by one
' lock, and replaces a logger when its file or debug mode no longer matches. Exceptions raised
' inside Log and that final LogMessage are swallowed.
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Services.Localization
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports Welnovel.DNN.Modules.DMX.Services.Notification
Imports Welnovel.DNN.Modules.DMX.Data

Namespace Services.Logging
Public Class LoggingController
    ''' <summary>
    ''' Host debug flag cached as the text of a Boolean; Nothing means not yet read. Nothing shown
    ''' resets it, so a later change to the host setting is not seen for the life of the application
    ''' domain.
    ''' </summary>
    Private Shared _IsInDebugMode As String = Nothing

    ''' <summary>
    ''' EntryId is passed ByRef so a value the provider sets flows back to the caller. A log id
    ''' below zero skips the audit email, and any exception from the provider or the mail step is
    ''' discarded.
    ''' </summary>
    Public Shared Sub Log(PortalId As Integer, ByRef EntryId As Integer, UserId As Integer, Operation As String)
        Try
            Dim LogId As Integer = LoggingProvider.Instance().Log(PortalId, EntryId, UserId, Operation)
            If LogId > -1 Then
                NotificationController.SendAuditEmail(PortalId, EntryId, UserId, Operation, LogId)
            End If
        Catch
            ' In case logging fails - do nothing
        End Try
    End Sub

    Public Shared Function GetLog(PortalId As Integer, startTime As Date, endTime As Date) As List(Of LogInfo)
        Return LoggingProvider.Instance().GetLog(PortalId, startTime, endTime)
    End Function

    Public Shared Function LogDataset(PortalId As Integer, Locale As String) As DataSet
        Dim ds As DataSet = Nothing
        ' Cached per portal and locale because the LogtypeName column holds text for that locale;
        ' portal 0 with locale "en-US" uses key "Log-0-en-US".
        Dim CacheKey As String = "Log-" & PortalId.ToString() & "-" & Locale
        ' A failed cache read or cast is ignored and treated as a miss, so the table is rebuilt
        ' below.
        Try ' Try get Cache
            ds = CType(DataCache.GetCache(CacheKey), DataSet)
        Catch ex As Exception
        End Try

        If ds Is Nothing Then
            ds = DotNetNuke.Common.Globals.ConvertDataReaderToDataSet(DataProvider.Instance().GetLogTypes(PortalId))
            ds.Tables(0).TableName = "LogTypes"

            ' The column exists only in memory. Each row gets the string for key LogTypeKey &
            ' ".Phrase" from its own resource file, or from the module's shared resources when the
            ' row has none.
            ds.Tables(0).Columns.Add(New DataColumn("LogtypeName", GetType(String)))
            For Each LogTypeRow As DataRow In ds.Tables(0).Rows
                If LogTypeRow.Item("ResourceFile") Is DBNull.Value Then LogTypeRow.Item("ResourceFile") = "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"
                LogTypeRow.Item("LogtypeName") = DotNetNuke.Services.Localization.Localization.GetString(CType(LogTypeRow.Item("LogTypeKey"), String) & ".Phrase", CType(LogTypeRow.Item("ResourceFile"), String), Locale)
            Next

            DataCache.SetCache(CacheKey, ds)
        End If
        ' A copy is returned so callers can change rows without altering the cached DataSet that
        ' later calls reuse.
        Return ds.Copy
    End Function

    ''' <summary>
    ''' Created lazily inside LogMessage; every read and write of it, and the file writes
    ''' themselves, happen under LoggersLock.
    ''' </summary>
    Private Shared Loggers As System.Collections.Generic.Dictionary(Of String, SimpleLogger)
    Private Shared ReadOnly LoggersLock As New Object()

    ''' <summary>
    ''' The short overloads use PortalId -1 (no portal column) and the DMX application. The format
    ''' variants call String.Format before reaching the try block, so a bad format string throws to
    ''' the caller.
    ''' </summary>
    Public Shared Sub LogMessage(messageLevel As SimpleLogger.Level, message As String)
        LogMessage(-1, LogApplications.DMX, Nothing, messageLevel, message)
    End Sub
    Public Shared Sub LogMessage(messageLevel As SimpleLogger.Level, messageFormat As String, ParamArray args() As Object)
        LogMessage(-1, LogApplications.DMX, Nothing, messageLevel, String.Format(messageFormat, args))
    End Sub
    Public Shared Sub LogMessage(exc As System.Exception, messageLevel As SimpleLogger.Level, message As String)
        LogMessage(-1, LogApplications.DMX, exc, messageLevel, message)
    End Sub
    Public Shared Sub LogMessage(PortalId As Integer, exc As System.Exception, messageLevel As SimpleLogger.Level, message As String)
        LogMessage(PortalId, LogApplications.DMX, exc, messageLevel, message)
    End Sub
    Public Shared Sub LogMessage(PortalId As Integer, exc As System.Exception, messageLevel As SimpleLogger.Level, messageFormat As String, ParamArray args() As Object)
        LogMessage(PortalId, LogApplications.DMX, exc, messageLevel, String.Format(messageFormat, args))
    End Sub
    Public Shared Sub LogMessage(PortalId As Integer, Application As String, exc As System.Exception, messageLevel As SimpleLogger.Level, messageFormat As String, ParamArray args() As Object)
        LogMessage(PortalId, Application, exc, messageLevel, String.Format(messageFormat, args))
    End Sub
    Public Shared Sub LogMessage(PortalId As Integer, Application As String, exc As System.Exception, messageLevel As SimpleLogger.Level, message As String)
        Try
            SyncLock LoggersLock
            ' A Nothing application name falls back to DMX so it can serve as the dictionary key.
            If Application Is Nothing Then Application = LogApplications.DMX
            If Loggers Is Nothing Then Loggers = New System.Collections.Generic.Dictionary(Of String, SimpleLogger)
            Dim Logger As SimpleLogger = Nothing

            ' The name ends in the current year and month, so the first message of a new month no
            ' longer matches the open logger's name, and the branch below closes it and opens the
            ' new month's file.
            Dim LogFilename As String = System.IO.Path.Combine(Paths.HostLogMapPath, Application & Now.ToString("-yyyy-MM") & ".log")
            If Not Loggers.ContainsKey(Application) Then
                If Not System.IO.Directory.Exists(Paths.HostLogMapPath) Then
                    System.IO.Directory.CreateDirectory(Paths.HostLogMapPath)
                End If
                ' Picks the Boolean constructor of SimpleLogger: debug mode enables every level,
                ' otherwise only Error and Fatal lines are written, so Debug messages are dropped
                ' on hosts not in debug mode.
                Logger = New SimpleLogger(LogFilename, True, IsInDebugMode)
                Logger.Start()
                If Logger IsNot Nothing And Loggers.ContainsKey(Application) = False Then
                    Loggers.Add(Application, Logger)
                End If
            Else
                Logger = Loggers.Item(Application)
                ' A logger is also rebuilt when its DebugMode differs from the cached host flag,
                ' which recomputes its level mask.
                If Logger.LogFilename <> LogFilename Or Logger.DebugMode <> IsInDebugMode Then
                    Logger.Stop()
                    If Not System.IO.Directory.Exists(Paths.HostLogMapPath) Then
                        System.IO.Directory.CreateDirectory(Paths.HostLogMapPath)
                    End If
                    Logger = New SimpleLogger(LogFilename, True, IsInDebugMode)
                    Logger.Start()
                    Loggers.Item(Application) = Logger
                End If
            End If
            If Logger IsNot Nothing Then
                If PortalId > -1 Then
                    ' PortalId is right-aligned in three characters, so portal 5 gives "  5 "
                    ' before the message.
                    Logger.WriteLogMsg(messageLevel, $"{PortalId,3} " & message)
                    ' The exception goes out as a second line at the same level: its message, then
                    ' the stack trace.
                    If exc IsNot Nothing Then
                        Logger.WriteLogMsg(messageLevel, $"{PortalId,3} " & $"Exception: {exc.Message}" & vbCrLf & exc.StackTrace)
                    End If
                Else
                    ' The format string has no placeholder, so this yields four spaces, keeping
                    ' lines without a portal aligned with the three-character portal column and
                    ' its space.
                    Logger.WriteLogMsg(messageLevel, String.Format("    ", PortalId) & message)
                    If exc IsNot Nothing Then
                        Logger.WriteLogMsg(messageLevel, String.Format("    ", PortalId) & $"Exception: {exc.Message}" & vbCrLf & exc.StackTrace)
                    End If
                End If
            End If
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function IsInDebugMode() As Boolean
        If _IsInDebugMode Is Nothing Then _IsInDebugMode = HostSettings.GetHostSettings().Debug.ToString()
        ' The cached "True" or "False" text is converted back to Boolean on return.
        Return _IsInDebugMode
    End Function

    ''' <summary>
    ''' Each message is logged separately at Debug level, so none reach the file unless the host is
    ''' in debug mode.
    ''' </summary>
    Public Shared Sub DebugLog(ParamArray Messages() As String)
        For Each Message In Messages
            LogMessage(SimpleLogger.Level.Debug, Message)
        Next
    End Sub

    ''' <summary>
    ''' args is handed on as the ParamArray array itself, so each element fills its own placeholder
    ''' rather than the array counting as one argument.
    ''' </summary>
    Public Shared Sub DebugLogFormat(format As String, ParamArray args() As Object)
        LogMessage(SimpleLogger.Level.Debug, format, args)
    End Sub

    ''' <summary>
    ''' Behaves exactly like DebugLog: every message goes out at Debug level.
    ''' </summary>
    Public Shared Sub SimpleLog(ParamArray Messages() As String)
        For Each Message In Messages
            LogMessage(SimpleLogger.Level.Debug, Message)
        Next
    End Sub
End Class
End Namespace
