' Turns entry audit-log events into per-user notification rows, then emails those rows, through
' DataProvider, LoggingController and the Notification class. HarvestNotifications reads a time
' window that starts at the host-level last-harvest stamp and ends at the current time. For each
' portal it gathers the recipients for each logged event and stores one NotificationInfo per user.
' It then advances the stamp, so the next run starts where this one ended. SendNotifications later
' groups each user's unsent rows by template and sends one email per template. SendMail and
' SendAuditEmail return an empty string on success and a readable error text otherwise.
Imports System.Data
Imports System.Net.Mail
Imports System.Text
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Host
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.Exceptions
Imports System.Text.RegularExpressions
Imports Welnovel.DNN.Modules.DMX.Services.Logging

Namespace Services.Notification
    Public Class NotificationController

        ''' <summary>
        ''' Host setting shared by GetLastHarvestTime and SetNewHarvestTime; it is host-wide, so
        ''' every portal is harvested over the same window.
        ''' </summary>
        Private Const LastHarvestSettingName As String = "DMX_LastHarvest"

#Region " Public Methods "

#Region " CRUD "

        ''' <summary>
        ''' Notification rows are keyed by the pair of log ID and user ID, which is also why the
        ''' harvest keeps at most one row per user for each log entry.
        ''' </summary>
        Public Shared Function GetNotification(LogId As Integer, UserId As Integer) As NotificationInfo
            Return CBO.FillObject(Of NotificationInfo)(DataProvider.Instance().GetNotification(LogId, UserId))
        End Function

        Public Shared Sub AddNotification(objNotification As NotificationInfo)
            DataProvider.Instance().AddNotification(objNotification.PortalId, objNotification.LogId, objNotification.Sent _
                                                    , objNotification.Template, objNotification.UserId)

        End Sub

        Public Shared Sub UpdateNotification(objNotification As NotificationInfo)
            DataProvider.Instance().UpdateNotification(objNotification.PortalId, objNotification.LogId, objNotification.Sent _
                        , objNotification.Template, objNotification.UserId)

        End Sub

        Public Shared Sub DeleteNotification(LogId As Integer, UserId As Integer)
            DataProvider.Instance().DeleteNotification(LogId, UserId)
        End Sub

#End Region

        ''' <summary>
        ''' log collects a human-readable run report for the caller, while LoggingController records
        ''' the same steps in the module log.
        ''' </summary>
        Public Shared Sub HarvestNotifications(ByRef log As StringBuilder)
            Dim FromDate As Date = GetLastHarvestTime()
            Dim ToDate As Date

            ' GetLastHarvestTime returns the Date default (year 1) on the first run, so this also
            ' covers a missing stamp; the window then becomes the last five minutes.
            If FromDate.Year < 2008 Then FromDate = Now.AddMinutes(-5)
            ' ToDate is fixed before any portal is read and becomes the next FromDate, so
            ' consecutive runs share their boundary instant.
            ToDate = Now

            log.AppendLine($"Harvesting from {FromDate:G} to {ToDate:G}")
            LoggingController.LogMessage(-1, LogApplications.NOTIFICATION, Nothing, SimpleLogger.Level.Info, "Harvesting from {0:G} to {1:G}", FromDate, ToDate)

            'loop through the Portals
            For Each objPortal As PortalInfo In (New PortalController).GetPortals
                Dim PortalSettings As Common.Settings.PortalSettings = Common.Settings.PortalSettings.GetPortalSettings(objPortal.PortalID)

                Dim aryLog As List(Of LogInfo) = LoggingController.GetLog(objPortal.PortalID, FromDate, ToDate)

                log.AppendLine($"Found {aryLog.Count} new events for portal '{objPortal.PortalName}'")
                LoggingController.LogMessage(objPortal.PortalID, LogApplications.NOTIFICATION, Nothing, SimpleLogger.Level.Info, "Found {0} new events for portal '{1}'", aryLog.Count, objPortal.PortalName)

                ' Counts log entries that reached recipient gathering, not individual notification
                ' rows.
                Dim intCount As Integer = 0

                For Each objLog As LogInfo In aryLog
                    Try
                        'Make sure the entry is not deleted
                        Dim objEntry = Entities.Entries.EntriesController.GetEntry(objPortal.PortalID, objLog.EntryId, "", True, False)

                        If objEntry IsNot Nothing AndAlso Not objEntry.Hidden Then
                            LoggingController.LogMessage(objPortal.PortalID, LogApplications.NOTIFICATION, Nothing, SimpleLogger.Level.Info, "Found event {0} for entryId {1}", objLog.Action, objEntry.EntryId)
                            ' there was a real change on the object

                            Dim users As New Dictionary(Of Integer, NotificationInfo)

                            ' Log types marked CustomSend produce no rows here.
                            If Not objLog.LogType.CustomSend Then

                                'Owner
                                If Not String.IsNullOrEmpty(objLog.LogType.NotifyOwner) Then
                                    AddUser(users, objPortal.PortalID, objLog.LogId, objLog.LogType.NotifyOwner, objEntry.Owner)
                                End If

                                'Approvers 
                                If Not String.IsNullOrEmpty(objLog.LogType.NotifyApprovers) AndAlso ((objLog.Action = "Approve") Or Not objEntry.IsApproved) Then
                                    AddUsers(users, objPortal.PortalID, objLog.LogId, objLog.LogType.NotifyApprovers, objEntry.Permissions, DefaultPermissionTypes.APPROVE)
                                End If

                                'Editors 
                                If Not String.IsNullOrEmpty(objLog.LogType.NotifyEditors) Then
                                    AddUsers(users, objPortal.PortalID, objLog.LogId, objLog.LogType.NotifyEditors, objEntry.Permissions, DefaultPermissionTypes.EDIT)
                                End If

                                'Self 
                                If Not String.IsNullOrEmpty(objLog.LogType.NotifySelf) Then
                                    AddUser(users, objPortal.PortalID, objLog.LogId, objLog.LogType.NotifySelf, objLog.UserId)
                                End If

                                'Subscribers 
                                If Not String.IsNullOrEmpty(objLog.LogType.NotifySubscribers) Then
                                    For Each objSubscription As Subscription.SubscriptionInfo In Subscription.SubscriptionsController.GetSubscriptionsForEntry(objPortal.PortalID, objEntry.EntryId)
                                        AddUser(users, objPortal.PortalID, objLog.LogId, objLog.LogType.NotifySubscribers, objSubscription.UserId)
                                    Next
                                End If
                                intCount += 1

                                For Each ni As NotificationInfo In users.Values
                                    ' A failed insert, for example a row that already exists for
                                    ' this log and user, is reported and the remaining users still
                                    ' get their rows.
                                    Try
                                        AddNotification(ni)
                                    Catch ex As Exception
                                        log.AppendLine($"Could not add notification for log {ni.LogId} and user {ni.UserId}")
                                        LoggingController.LogMessage(objPortal.PortalID, LogApplications.NOTIFICATION, ex, SimpleLogger.Level.Error, "Error in AddNotification")
                                    End Try
                                Next

                            End If

                        End If

                    Catch ex As Exception
                        log.AppendLine($"Experienced error harvesting LogInfo {objLog.LogId}: '{ex.Message}'. Stacktrace: {ex.StackTrace}")
                    End Try
                Next


                If intCount > 0 Then
                    log.AppendLine($"Adding {intCount} notifications for portal '{objPortal.PortalName}'")
                End If

            Next
            'set new ToDate
            SetNewHarvestTime(ToDate)
        End Sub

        ''' <summary>
        ''' Only permissions whose key matches permissionKey count. A user-level grant adds that
        ''' user, and a role grant adds every member returned for the role. Both can apply to the
        ''' same permission record, and AddUser removes the duplicates.
        ''' </summary>
        Private Shared Sub AddUsers(ByRef list As Dictionary(Of Integer, NotificationInfo), portalId As Integer, logId As Integer, template As String, permissions As EntryPermissionCollection, permissionKey As String)
            For Each objPermission As EntryPermissionInfo In permissions
                If objPermission.PermissionKey = permissionKey Then
                    If objPermission.UserId > 0 Then
                        AddUser(list, portalId, logId, template, objPermission.UserId)
                    End If
                    If objPermission.RoleId > -1 Then
                        Using dr As IDataReader = DataProvider.Instance().GetUsersByRoleId(objPermission.RoleId)
                            While dr.Read
                                AddUser(list, portalId, logId, template, CType(dr.Item("UserID"), Integer))
                            End While
                        End Using
                    End If
                End If
            Next
        End Sub

        Private Shared Sub AddUser(ByRef list As Dictionary(Of Integer, NotificationInfo), portalId As Integer, logId As Integer, template As String, userId As Integer)
            If list.ContainsKey(userId) = False Then
                ' The row is created unsent, with Nothing as its sent time.
                list.Add(userId, New NotificationInfo(userId, logId, portalId, Nothing, template))
                LoggingController.LogMessage(portalId, LogApplications.NOTIFICATION, Nothing, SimpleLogger.Level.Info, "Adding User ID {0} to notification list", userId)
            End If
        End Sub

        ''' <summary>
        ''' Returns the stored stamp, or the Date default when none exists; in the second case it
        ''' also writes the current time so that SetNewHarvestTime has a row to update.
        ''' </summary>
        Public Shared Function GetLastHarvestTime() As Date
            Dim lastHarvestTime As Date
            Using dr As IDataReader = DataProvider.Instance().GetHostSetting(LastHarvestSettingName)
                If dr IsNot Nothing Then
                    While dr.Read
                        ' Only the first row is read; Exit While stops after it.
                        lastHarvestTime = CDate(Globals.DateDeserialize(CType(dr("SettingValue"), String)))
                        Exit While
                    End While
                End If
            End Using
            'If no harvest has been done yet, set harvest time to now
            If lastHarvestTime = Nothing Then
                ' If the add fails, the setting is overwritten with an update instead.
                Try
                    DataProvider.Instance().AddHostSetting(LastHarvestSettingName, Globals.DateSerialize(Now))
                Catch ex As Exception
                    ' Could be a race condition, because another process has just added the timestamp
                    DataProvider.Instance().UpdateHostSetting(LastHarvestSettingName, Globals.DateSerialize(Now))
                End Try
            End If
            Return lastHarvestTime
        End Function

        Public Shared Sub SetNewHarvestTime(newTime As Date)
            ' Only updates; it relies on the row created by GetLastHarvestTime, which
            ' HarvestNotifications always calls first.
            DataProvider.Instance().UpdateHostSetting(LastHarvestSettingName, Globals.DateSerialize(newTime))
        End Sub

        Public Shared Sub SendNotifications(ByRef log As StringBuilder)
            For Each objPortal As PortalInfo In (New PortalController).GetPortals
                'load the Portal Settings
                Dim objPortalSettings As New Common.Settings.PortalSettings(objPortal.PortalID)
                Dim NumMails As Integer = 0
                ' The reader yields the users the data layer returns for this portal; each user is
                ' handled in its own Try, so an error for one user does not stop the others.
                Using dr As IDataReader = DataProvider.Instance().GetUsersToNotify(objPortal.PortalID)
                    While dr.Read
                        Dim userId = CType(dr.Item("UserID"), Integer)
                        Try
                            Dim Settings As New Common.Settings.UserSettings(objPortal.PortalID, userId)

                            Dim interval As Integer = Settings.EmailInterval
                            ' A negative user interval means the user has no interval of their
                            ' own, so the portal's interval in minutes applies.
                            If interval < 0 Then ' use global interval, if user interval option not set
                                interval = objPortalSettings.EmailInterval
                            End If

                            ' Example: with an interval of 60 and LastEmail at 10:00, a run at
                            ' 10:30 skips the user and a run at 11:01 mails them.
                            If Settings.LastEmail.AddMinutes(interval) < Now() Then 'Is mailtime 
                                'first, get all tamplateKeys
                                Dim TemplateKeys As New Dictionary(Of String, Notification)
                                For Each ni As NotificationInfo In GetUnsentNotifications(objPortal.PortalID, userId)
                                    If Not TemplateKeys.ContainsKey(ni.Template) Then
                                        TemplateKeys.Add(ni.Template, New Notification(objPortal.PortalID, ni.Template, userId))
                                    End If
                                    TemplateKeys(ni.Template).NotificationList.Add(ni)
                                Next
                                'we go through all templates that need to be send:
                                For Each n As Notification In TemplateKeys.Values
                                    ' The portal's Notifications setting is passed to each
                                    ' Notification before Send is called.
                                    n.SendEmail = objPortalSettings.Notifications
                                    Dim sendOutCome As String = n.Send()
                                    LoggingController.LogMessage(objPortal.PortalID, LogApplications.NOTIFICATION, Nothing, SimpleLogger.Level.Info, "Sending email to user ID {0}. Results in '{1}'.", userId, sendOutCome)

                                    If sendOutCome = "" Then '"" means email sent successfully
                                        NumMails += 1
                                    Else
                                        log.AppendLine($"Sending email to user ID {userId}. Results in '{sendOutCome}'.")
                                    End If
                                Next
                                ' LastEmail is advanced after all templates, whether or not each
                                ' send succeeded, so failed templates wait a full interval. An
                                ' exception before this line leaves LastEmail unchanged.
                                Settings.LastEmail = Now
                                Settings.UpdateSettings()
                            End If
                        Catch ex As Exception
                            log.AppendLine($"Experienced error mailing User {userId}: '{ex.Message}'. Stacktrace: {ex.StackTrace}")
                            LoggingController.LogMessage(objPortal.PortalID, LogApplications.NOTIFICATION, ex, SimpleLogger.Level.Error, "Experienced error mailing User {0}", userId)
                        End Try
                    End While
                End Using
                log.AppendLine($"Sent {NumMails} emails in portal {objPortal.PortalID}.")
                LoggingController.LogMessage(objPortal.PortalID, LogApplications.NOTIFICATION, Nothing, SimpleLogger.Level.Info, "Sent {0} emails.", NumMails)
            Next

        End Sub

        ''' <summary>
        ''' Returns an empty string when the message was sent or when message is Nothing, otherwise
        ''' a text describing the failure. The SMTP settings are read from the DNN host
        ''' configuration.
        ''' </summary>
        Public Shared Function SendMail(PortalId As Integer, message As MailMessage) As String
            Dim SendOutCome As String
            SendOutCome = ""
            Dim smtpServer As String = Host.SMTPServer
            Dim userName As String = Host.SMTPUsername
            Dim Password As String = Host.SMTPPassword
            Dim auth As String = Host.SMTPAuthentication
            Dim SSL As Boolean = Host.EnableSMTPSSL
            If message IsNot Nothing Then
                ' In debug mode a copy of the email is written to a uniquely named file in the
                ' host log path before sending. Reading the fields is wrapped in an empty Catch,
                ' so a message with no recipients still produces a partial file.
                If Common.Settings.HostSettings.GetHostSettings.Debug Then
                    Dim SB As New StringBuilder
                    SB.AppendLine("DMX Email")
                    SB.AppendLine("")
                    Try
                        SB.AppendLine("Subject    : " & message.Subject)
                        SB.AppendLine("Email To   : " & message.To(0).Address)
                        SB.AppendLine("Email From : " & message.From.Address)
                        For Each att As Attachment In message.Attachments
                            SB.AppendLine("Attachment : " & att.Name)
                        Next
                        SB.AppendLine("Body:")
                        SB.AppendLine(message.Body)
                    Catch
                    End Try
                    Dim fileName As String = Common.Settings.HostSettings.GetHostSettings.HostLogPath _
                        & "DMXEmail-" & Now.ToString("yyyy-MM-dd-hh-mm-ss-") & Globals.RandomString(3, 5) & ".log"

                    Globals.SaveTextToFile(fileName, SB.ToString)
                End If
                Dim intPort As Integer = Null.NullInteger
                ' A server value such as "mail.host:587" is split into the host "mail.host" and
                ' port 587. Text after the colon that is not a number makes Int32.Parse throw to
                ' the caller, because this runs outside the Try.
                Dim intPos As Integer = smtpServer.IndexOf(":")
                If intPos > -1 Then
                    intPort = Int32.Parse(smtpServer.Substring(intPos + 1, smtpServer.Length - intPos - 1))
                    smtpServer = smtpServer.Substring(0, intPos)
                End If

                Dim mailClient As New SmtpClient()
                ' With no host configured, the SmtpClient keeps the settings it picked up on
                ' construction.
                If smtpServer <> "" Then
                    mailClient.Host = smtpServer
                    If intPort > Null.NullInteger Then
                        mailClient.Port = intPort
                    End If
                    Select Case auth
                        Case ""
                            ' anonymous
                        Case "0"
                            ' anonymous
                        Case "1" ' basic
                            ' Basic authentication sets credentials only when both user name and
                            ' password are non-empty; otherwise the client keeps its default
                            ' credential behaviour.
                            If userName <> "" And Password <> "" Then
                                mailClient.UseDefaultCredentials = False
                                mailClient.Credentials = New System.Net.NetworkCredential(userName, Password)
                            End If
                        Case "2" ' NTLM
                            mailClient.UseDefaultCredentials = True
                    End Select
                End If
                mailClient.EnableSsl = SSL
                Try
                    mailClient.Send(message)
                Catch exc As SmtpFailedRecipientException
                    Dim objPortal As PortalInfo = (New PortalController).GetPortal(PortalId)
                    SendOutCome = String.Format(Localization.GetString(PortalId, objPortal.DefaultLanguage, "FailedRecipient", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources", Threading.Thread.CurrentThread.CurrentCulture.Name), exc.FailedRecipient)
                    Exceptions.LogException(exc)
                Catch exc As SmtpException
                    Dim objPortal As PortalInfo = (New PortalController).GetPortal(PortalId)
                    SendOutCome = Localization.GetString(PortalId, objPortal.DefaultLanguage, "SMTPConfigurationProblem", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources", Threading.Thread.CurrentThread.CurrentCulture.Name)
                    Exceptions.LogException(exc)
                Catch exc As Exception
                    ' When there is an inner exception, its message is appended to the outer
                    ' message and only the inner exception is logged.
                    If Not (IsNothing(exc.InnerException)) Then
                        SendOutCome = exc.Message & vbCrLf & exc.InnerException.Message
                        Exceptions.LogException(exc.InnerException)
                    Else
                        SendOutCome = exc.Message
                        Exceptions.LogException(exc)
                    End If
                Finally
                    ' The message is always disposed here, so callers must not use it or its
                    ' attachments after calling SendMail.
                    message.Dispose()
                    mailClient.Dispose()
                End Try
            End If
            Return SendOutCome
        End Function

        ''' <summary>
        ''' Returns an empty string both when no audit mail is due and when it was sent. Otherwise
        ''' it returns the error text from Notification.Send.
        ''' </summary>
        Public Shared Function SendAuditEmail(PortalId As Integer, ByRef EntryId As Integer, UserId As Integer, Operation As String, LogId As Integer) As String
            Dim SendOutCome As String
            ' Audit mail depends on the NotifyAudit flag of the log type named by Operation in
            ' this portal.
            If Not LogTypesController.GetLogType(Operation, PortalId).NotifyAudit Then
                SendOutCome = ""
            Else
                'Notify the audit alias
                Dim SendTo As String = Common.Settings.PortalSettings.GetPortalSettings(PortalId).AuditEmail
                ' Only addresses whose last label has at least 2 letters pass. Anything else skips the
                ' audit without an error.
                If Not Regex.Match(SendTo, "^(?i)[A-Z0-9._%-]+@[A-Z0-9.-]+\.[A-Z]{2,}(?-i)$").Success Then
                    SendOutCome = ""
                Else
                    Dim objUser As New DMXUser
                    Dim objNotification As New Notification(PortalId, "CORE_AUDIT", objUser)
                    ' The audit row is built in memory with a sent time of now, and it is never
                    ' stored through AddNotification.
                    Dim ni As New NotificationInfo(UserId, LogId, PortalId, Now, "CORE_AUDIT")
                    ni.Log.LogType.AttachFile = False ' do not attach files to audit email
                    objNotification.NotificationList.Add(ni)
                    ' Sends to the portal's audit address rather than to a user account.
                    SendOutCome = objNotification.Send(SendTo)
                End If
            End If
            Return SendOutCome
        End Function

        Public Shared Function GetUnsentNotifications(PortalID As Integer, UserId As Integer) As Collections.ArrayList
            ' Returns an ArrayList of NotificationInfo objects, which SendNotifications groups by
            ' template.
            Return CBO.FillCollection(DataProvider.Instance().GetUnsentNotifications(PortalID, UserId), GetType(NotificationInfo))
        End Function

        Public Shared Sub RemoveOldUserNotifications()
            ' The rows to remove are chosen entirely by the data provider.
            DataProvider.Instance().RemoveOldUserNotifications()
        End Sub

#End Region

    End Class
End Namespace
