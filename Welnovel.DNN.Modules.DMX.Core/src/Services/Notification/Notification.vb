' Builds and sends a localized notification email to one portal user, covering one or more queued
' notifications or a caller-supplied list of entries. A caller fills NotificationList, or sets
' SendCustom and EntryIDList, and then calls Send. Send picks the attachments, switches to the
' recipient's culture and loads the subject, body and repeat templates through LoadTemplates. It
' expands tokens through GetTokenReplace and the two repeat evaluators, mails the result and
' stamps each notification as sent. LogType, ResourceFile and the template fields are shared
' state: reading LogType can change ResourceFile, and Send overwrites the templates on every call.
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports System.Web
Imports System.Text
Imports System.Text.RegularExpressions
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.Personalization
Imports DotNetNuke.Services.Mail
Imports DotNetNuke.Services.Tokens
Imports DotNetNuke.Services.Localization
Imports System.Threading

Namespace Services.Notification
Public Class Notification
    ''' <summary>
    ''' Matches tags such as [Changes:RepeatTemplate] in any letter case and captures the name
    ''' before the colon, here "Changes", which LoadTemplates turns into the resource key
    ''' "Changes.RepeatTemplate".
    ''' </summary>
    Public Const glbRepeatTemplateRegex As String = "(?i)\[(\w+):RepeatTemplate\](?-i)"

    Private _notificationKey As String = ""
    ''' <summary>
    ''' Queued notifications this email covers; Send marks each one sent, and the non-custom path
    ''' derives EntryIDList and the repeat sections from it.
    ''' </summary>
    Private _notificationList As New List(Of NotificationInfo)
    ''' <summary>
    ''' Entry ids to attach or repeat over; Send rebuilds it from NotificationList unless SendCustom
    ''' is set, in which case the caller's list is used as it stands.
    ''' </summary>
    Private _entryIDList As New List(Of Integer)
    Private _logType As LogTypeInfo

    ''' <summary>
    ''' Full path of the file to attach; an empty value means no attachment is added to the message.
    ''' </summary>
    Private _attachedFile As String = ""
    Private _attachedFilename As String
    Private _deleteAttachedFile As Boolean = True
    Private _subjectTemplate As String
    Private _bodyTemplate As String
    ''' <summary>
    ''' Maps a repeat tag name to its localized template text; LoadTemplates replaces the whole
    ''' dictionary on each Send, so entries set beforehand do not survive.
    ''' </summary>
    Private _repeatTemplates As New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)
    Private _recipient As UserInfo
    Private _portal As PortalInfo
    ''' <summary>
    ''' Portal administrator, loaded in every constructor and handed to each token replacer
    ''' alongside the recipient.
    ''' </summary>
    Private _dnnAdmin As UserInfo
    Private _sendEmail As Boolean = True
    ''' <summary>
    ''' Resource file for the subject, body and repeat templates; setting LogType, or reading it for
    ''' the first time while notifications are queued, switches this to that log type's file.
    ''' </summary>
    Private _resourceFile As String = "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"
    ''' <summary>
    ''' When True, Send uses the caller's EntryIDList and the class LogType instead of deriving
    ''' entries from the queued notifications.
    ''' </summary>
    Private _sendCustom As Boolean = False
    Public ExtraPropertySources As New Dictionary(Of String, IPropertyAccess)

    ''' <summary>
    ''' Loads the portal, the recipient by id and the portal administrator; the other overloads
    ''' differ only in taking a ready UserInfo or a different resource file.
    ''' </summary>
    Public Sub New(ByVal PortalId As Integer, ByVal NotificationKey As String, ByVal RecipientId As Integer)

        Dim uController As New UserController
        Dim pController As New PortalController

        _portal = pController.GetPortal(PortalId)

        _notificationKey = NotificationKey
        _recipient = uController.GetUser(PortalId, RecipientId)
        _dnnAdmin = uController.GetUser(PortalId, _portal.AdministratorId)

    End Sub

    Public Sub New(ByVal PortalId As Integer, ByVal NotificationKey As String, ByVal Recipient As UserInfo)

        Dim uController As New UserController
        Dim pController As New PortalController

        _portal = pController.GetPortal(PortalId)

        _notificationKey = NotificationKey
        _recipient = Recipient
        _dnnAdmin = uController.GetUser(PortalId, _portal.AdministratorId)

    End Sub

    ''' <summary>
    ''' Same as the id overload, but templates come from UseResourceFile instead of the shared
    ''' module file, until LogType switches it.
    ''' </summary>
    Public Sub New(ByVal PortalId As Integer, ByVal NotificationKey As String, ByVal UseResourceFile As String, ByVal RecipientId As Integer)

        Dim uController As New UserController
        Dim pController As New PortalController

        _portal = pController.GetPortal(PortalId)

        _notificationKey = NotificationKey
        _resourceFile = UseResourceFile
        _recipient = uController.GetUser(PortalId, RecipientId)
        _dnnAdmin = uController.GetUser(PortalId, _portal.AdministratorId)

    End Sub

    Public Sub New(ByVal PortalId As Integer, ByVal NotificationKey As String, ByVal UseResourceFile As String, ByVal Recipient As UserInfo)

        Dim uController As New UserController
        Dim pController As New PortalController

        _portal = pController.GetPortal(PortalId)

        _notificationKey = NotificationKey
        _resourceFile = UseResourceFile
        _recipient = Recipient
        _dnnAdmin = uController.GetUser(PortalId, _portal.AdministratorId)

    End Sub

#Region " Properties "

    Public Property SendEmail() As Boolean
        Get

            Return _sendEmail

        End Get
        Set(ByVal value As Boolean)
            _sendEmail = value
        End Set
    End Property

    Public Property RepeatTemplates() As Dictionary(Of String, String)
        Get

            Return _repeatTemplates

        End Get
        Set(ByVal value As Dictionary(Of String, String))
            _repeatTemplates = value
        End Set
    End Property

    ''' <summary>
    ''' LoadTemplates replaces this with the localized body for the key during Send, so a value set
    ''' before Send is not the one mailed.
    ''' </summary>
    Public Property BodyTemplate() As String
        Get

            Return _bodyTemplate

        End Get
        Set(ByVal value As String)
            _bodyTemplate = value
        End Set
    End Property

    ''' <summary>
    ''' LoadTemplates replaces this with the localized subject for the key during Send.
    ''' </summary>
    Public Property SubjectTemplate() As String
        Get

            Return _subjectTemplate

        End Get
        Set(ByVal value As String)
            _subjectTemplate = value
        End Set
    End Property

    Public Property DeleteAttachedFile() As Boolean
        Get

            Return _deleteAttachedFile

        End Get
        Set(ByVal value As Boolean)
            _deleteAttachedFile = value
        End Set
    End Property

    Public Property AttachedFile() As String
        Get

            Return _attachedFile

        End Get
        Set(ByVal value As String)
            _attachedFile = value
        End Set
    End Property

    Public Property AttachedFilename() As String
        Get

            Return _attachedFilename

        End Get
        Set(ByVal value As String)
            _attachedFilename = value
        End Set
    End Property

    ''' <summary>
    ''' Falls back first to the log type of the first queued notification, then to an "Unknown" log
    ''' type for the portal, so the getter always yields a value; the first fallback also switches
    ''' the resource file.
    ''' </summary>
    Public Property LogType() As LogTypeInfo
        Get

            If _logType Is Nothing AndAlso NotificationList.Count > 0 Then
                _logType = NotificationList(0).Log.LogType
                _resourceFile = _logType.ResourceFile
            End If

            If _logType Is Nothing Then
                _logType = New LogTypeInfo("Unknown", _portal.PortalID, False, True, "", False, "", "", "", "", "Unknown")
            End If

            Return _logType

        End Get
        Set(ByVal value As LogTypeInfo)
            _logType = value
            _resourceFile = _logType.ResourceFile
        End Set
    End Property

    Public Property EntryIDList() As List(Of Integer)
        Get

            Return _entryIDList

        End Get
        Set(ByVal value As List(Of Integer))
            _entryIDList = value
        End Set
    End Property

    Public Property NotificationList() As List(Of NotificationInfo)
        Get

            Return _notificationList

        End Get
        Set(ByVal value As List(Of NotificationInfo))
            _notificationList = value
        End Set
    End Property

    ''' <summary>
    ''' An empty value resolves to the shared module resource file.
    ''' </summary>
    Public Property ResourceFile() As String
        Get

            If String.IsNullOrEmpty(_resourceFile) Then
                _resourceFile = "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"
            End If

            Return _resourceFile

        End Get
        Set(ByVal value As String)
            _resourceFile = value
        End Set
    End Property

    Public Property SendCustom() As Boolean
        Get
            Return _sendCustom
        End Get
        Set(ByVal value As Boolean)
            _sendCustom = value
        End Set
    End Property

#End Region

#Region " Shared Methods "

    Public Function Send() As String
        Return Send("")
    End Function

    ''' <summary>
    ''' Returns the mail controller's message, or an empty string when SendEmail is False; an empty
    ''' overrideEmail sends to the recipient's own address.
    ''' </summary>
    Public Function Send(ByVal overrideEmail As String) As String

        Dim returnMessage As String = ""

        If overrideEmail = "" Then
            overrideEmail = _recipient.Email
        End If

        Dim entry As EntryInfo = Nothing

        ' Only notifications whose log type asks for attachments contribute entries; for example,
        ' three notifications where two attach files for entries 12 and 15 give EntryIDList {12,
        ' 15}.
        If Not SendCustom Then
            EntryIDList = New List(Of Integer)
            For Each NotificationInfo As NotificationInfo In NotificationList
                If NotificationInfo.Log.LogType.AttachFile Then
                    EntryIDList.Add(NotificationInfo.Log.EntryId)
                End If
            Next
        End If

        ' A single entry is loaded only if the recipient may view it or is a superuser; with no
        ' entry loaded, the single-file branches below add no attachment.
        If EntryIDList.Count = 1 AndAlso (EntryPermissionController.HasEntryPermission(_portal.PortalID, EntryIDList(0), DefaultPermissionTypes.VIEW, _recipient.UserID) Or _recipient.IsSuperUser) Then

            entry = EntriesController.GetEntry(LogType.PortalId, EntryIDList(0))

        End If

        If SendCustom Then
            ' First find out if we need attachments
            If LogType.AttachFile Then
                If EntryIDList.Count = 1 AndAlso entry IsNot Nothing AndAlso entry.EntryType.StartsWith("File") Then

                    Dim filepath As String
                    If entry IsNot Nothing Then

                        filepath = Globals.GetTempFilepath(_portal.PortalID)

                        AttachedFile = Common.EntryUtils.SaveEntryToDisk(entry, filepath)
                        AttachedFilename = entry.OriginalFileName

                    End If

                Else
                    ' Zips the listed entries, passing the recipient's user id, so {12, 15}
                    ' becomes one Files.zip attachment.
                    AttachedFile = Compression.ZipUp(LogType.PortalId, _recipient.UserID, EntryIDList, False)
                    AttachedFilename = "Files.zip"
                End If
            End If
        Else
            ' Non-custom sends attach one viewable file entry directly and zip two or more
            ' entries. Zero entries, or a single entry that is not a viewable file, get no
            ' attachment.
            If EntryIDList.Count = 1 AndAlso entry IsNot Nothing AndAlso entry.EntryType.StartsWith("File") Then

                Dim filepath As String
                If entry IsNot Nothing Then

                    filepath = Globals.GetTempFilepath(_portal.PortalID)

                    AttachedFile = Common.EntryUtils.SaveEntryToDisk(entry, filepath)
                    AttachedFilename = entry.OriginalFileName

                End If

            ElseIf EntryIDList.Count > 1 Then
                AttachedFile = Compression.ZipUp(LogType.PortalId, _recipient.UserID, EntryIDList, False)
                AttachedFilename = "Files.zip"
            End If
        End If

        Dim culture As System.Globalization.CultureInfo

        culture = System.Threading.Thread.CurrentThread.CurrentCulture
        Dim originalCulture As System.Globalization.CultureInfo = culture
        Dim originalUICulture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentUICulture
        ' The recipient's preferred locale wins, and an empty one falls back to the portal default
        ' language. Both thread cultures are set so lookups and token formatting follow it, and
        ' they are restored once the subject and body are rendered.
        If String.IsNullOrEmpty(_recipient.Profile.PreferredLocale) Then
            culture = New System.Globalization.CultureInfo(_portal.DefaultLanguage)
        Else
            culture = New System.Globalization.CultureInfo(_recipient.Profile.PreferredLocale)
        End If
        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = culture
            System.Threading.Thread.CurrentThread.CurrentUICulture = culture

            ' Passes the culture name, for example "de-DE", as the locale for every template
            ' lookup.
            LoadTemplates(culture.Name)

            Dim Placeholder As DMXTokenReplace

            ' The shared replacer uses the first entry id and the first notification where
            ' present; a missing index is swallowed inside GetTokenReplace and leaves that source
            ' empty.
            Placeholder = GetTokenReplace(0, 0)

            SubjectTemplate = Placeholder.ReplaceAllTokens(SubjectTemplate)

            If SendCustom Then
                ' Repeat tags are expanded before the body's own tokens, so each repeated copy
                ' gets per-entry or per-notification values rather than the shared ones from the
                ' first item.
                BodyTemplate = Regex.Replace(BodyTemplate, Notification.glbRepeatTemplateRegex, New System.Text.RegularExpressions.MatchEvaluator(AddressOf ReplaceRepeatTemplateCustom))
            Else
                BodyTemplate = Regex.Replace(BodyTemplate, Notification.glbRepeatTemplateRegex, New System.Text.RegularExpressions.MatchEvaluator(AddressOf ReplaceRepeatTemplate))
            End If
            BodyTemplate = Placeholder.ReplaceAllTokens(BodyTemplate)
        Finally
            System.Threading.Thread.CurrentThread.CurrentCulture = originalCulture
            System.Threading.Thread.CurrentThread.CurrentUICulture = originalUICulture
        End Try

        ' In host debug mode, the rendered subject and body are written to the portal log folder
        ' under a name built from the current tick count, giving each send its own file.
        If Common.Settings.HostSettings.GetHostSettings().Debug Then
            Globals.SaveTextToFile(Paths.GetMappedPath(Paths.PathTypes.Log, _portal.PortalID) & "Email-" & Now.Ticks.ToString & ".resources", SubjectTemplate & vbCrLf & vbCrLf & BodyTemplate)
        End If

        If SendEmail Then

            ' The portal's notification sender address is used, falling back to the portal email
            ' when it is empty.
            Dim emailFrom As String = Common.Settings.PortalSettings.GetPortalSettings(_portal.PortalID).NotificationsFromAddress

            If emailFrom = "" Then
                emailFrom = _portal.Email
            End If

            Dim message As New System.Net.Mail.MailMessage(emailFrom, overrideEmail)

            With message
                .SubjectEncoding = System.Text.Encoding.UTF8
                .Subject = HtmlUtils.StripWhiteSpace(SubjectTemplate, True)
                .BodyEncoding = System.Text.Encoding.UTF8
                ' HTML bodies go out as a plain-text body from ConvertToText plus an HTML
                ' alternate view, so mail clients can show either; other bodies are sent as plain
                ' text.
                If HtmlUtils.IsHtml(BodyTemplate) Then
                    .IsBodyHtml = False
                    Dim alternate As System.Net.Mail.AlternateView = System.Net.Mail.AlternateView.CreateAlternateViewFromString(BodyTemplate, Nothing, System.Net.Mime.MediaTypeNames.Text.Html)
                    .AlternateViews.Add(alternate)
                    Dim plainBody As String = DotNetNuke.Services.Mail.Mail.ConvertToText(BodyTemplate)
                    .Body = plainBody
                Else
                    .IsBodyHtml = False
                    .Body = BodyTemplate
                End If
            End With

            ' The attachment is shown under AttachedFilename, such as the entry's original name or
            ' Files.zip, instead of the temp file's name.
            If AttachedFile <> "" Then
                Dim MyAttachment As System.Net.Mail.Attachment
                MyAttachment = New System.Net.Mail.Attachment(AttachedFile)
                'Assign value to the Attachment Name property
                MyAttachment.Name = AttachedFilename
                message.Attachments.Add(MyAttachment)
            End If

            returnMessage = NotificationController.SendMail(_portal.PortalID, message)

        End If

        ' Every queued notification is stamped and saved as sent, even when SendEmail is False.
        For Each NotificationInfo As NotificationInfo In NotificationList
            NotificationInfo.Sent = Now
            NotificationController.UpdateNotification(NotificationInfo)
        Next

        Return returnMessage

    End Function

    ''' <summary>
    ''' Expands one repeat tag once per queued notification, in list order, with tokens from that
    ''' notification and its logged entry; three notifications give three copies joined without a
    ''' separator. LoadTemplates registered the tag from this same body, so the lookup finds it, and
    ''' an empty template removes the tag.
    ''' </summary>
    Private Function ReplaceRepeatTemplate(ByVal m As Match) As String
        Dim RepeatTemplate As String = RepeatTemplates(m.Groups(1).Value)
        Dim repeatResults As New StringBuilder()
        If Not String.IsNullOrEmpty(RepeatTemplate) Then
            For i As Integer = 0 To NotificationList.Count - 1
                Dim Placeholder As DMXTokenReplace

                Placeholder = GetTokenReplace(-1, i)

                repeatResults.Append(Placeholder.ReplaceAllTokens(RepeatTemplate))
            Next
        End If
        Return repeatResults.ToString
    End Function

    ''' <summary>
    ''' Custom counterpart that repeats once per id in EntryIDList with no notification, so log
    ''' tokens come from the class LogType.
    ''' </summary>
    Private Function ReplaceRepeatTemplateCustom(ByVal m As Match) As String
        Dim RepeatTemplate As String = RepeatTemplates(m.Groups(1).Value)
        Dim repeatResults As New StringBuilder()
        If Not String.IsNullOrEmpty(RepeatTemplate) Then
            For i As Integer = 0 To EntryIDList.Count - 1
                Dim Placeholder As DMXTokenReplace

                Placeholder = GetTokenReplace(i, -1)

                repeatResults.Append(Placeholder.ReplaceAllTokens(RepeatTemplate))
            Next
        End If
        Return repeatResults.ToString
    End Function

#End Region

    ''' <summary>
    ''' Builds a token replacer from an index into EntryIDList and one into NotificationList, where
    ''' -1 skips that source. Lookup failures, such as an index past the end, are swallowed and
    ''' leave the entry or notification empty. When the id list yields no entry, the notification's
    ''' logged entry is used, and the class LogType is passed only when there is no notification
    ''' log.
    ''' </summary>
    Private Function GetTokenReplace(ByVal EntryIdIndex As Integer, ByVal NotificationIdIndex As Integer) As DMXTokenReplace

        Dim EntryInfo As EntryInfo = Nothing

        If EntryIdIndex > -1 Then
            ' Need to get the entry first
            Try
                EntryInfo = EntriesController.GetEntry(LogType.PortalId, Common.Globals.GetAnInteger(EntryIDList(EntryIdIndex)))
            Catch ex As Exception

            End Try
        End If

        Dim NotificationInfo As NotificationInfo = Nothing
        If NotificationIdIndex > -1 Then
            Try
                NotificationInfo = NotificationList(NotificationIdIndex)
                If EntryInfo Is Nothing Then
                    EntryInfo = EntriesController.GetEntry(LogType.PortalId, NotificationInfo.Log.EntryId)
                End If
            Catch ex As Exception

            End Try
        End If

        Dim Log As LogInfo = Nothing
        If NotificationInfo IsNot Nothing Then
            Log = NotificationInfo.Log
        End If

        Dim tokenLogType As LogTypeInfo = Nothing
        If Log Is Nothing Then
            tokenLogType = Me.LogType
        End If

        Dim DMXTokenReplace As DMXTokenReplace
        ' Extra property sources are passed through only when at least one has been registered.
        If ExtraPropertySources.Count > 0 Then
            DMXTokenReplace = New DMXTokenReplace(_portal.PortalID, EntryInfo, Log, tokenLogType, _dnnAdmin, _recipient, ExtraPropertySources)
        Else
            DMXTokenReplace = New DMXTokenReplace(_portal.PortalID, EntryInfo, Log, tokenLogType, _dnnAdmin, _recipient)
        End If

        Return DMXTokenReplace

    End Function

#Region " Private Methods "

    ''' <summary>
    ''' Looks up "&lt;key&gt;.Subject" and "&lt;key&gt;.Body" in ResourceFile for the locale, for
    ''' example "EntryAdded.Subject". A missing template falls back to the shared "ResourceNotFound"
    ''' message, formatted with the key and the log type's resource file. If that is missing too, it
    ''' falls back to a fixed English text.
    ''' </summary>
    Private Sub LoadTemplates(ByVal locale As String)
        ' clear the repeatTemplate collection so it doesn't get called repeat times
        _repeatTemplates = New Dictionary(Of String, String)
        _subjectTemplate = Localization.GetString(_portal.PortalID, _portal.DefaultLanguage, _notificationKey & ".Subject", ResourceFile, locale)
        _bodyTemplate = Localization.GetString(_portal.PortalID, _portal.DefaultLanguage, _notificationKey & ".Body", ResourceFile, locale)
        If String.IsNullOrEmpty(_subjectTemplate) Then
            _subjectTemplate = String.Format(Localization.GetString(_portal.PortalID, _portal.DefaultLanguage, "ResourceNotFound", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources", locale), _notificationKey & ".Subject", LogType.ResourceFile)
        End If
        If String.IsNullOrEmpty(_bodyTemplate) Then
            _bodyTemplate = String.Format(Localization.GetString(_portal.PortalID, _portal.DefaultLanguage, "ResourceNotFound", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources", locale), _notificationKey & ".Body", LogType.ResourceFile)
        End If
        If String.IsNullOrEmpty(_bodyTemplate) Then
            _bodyTemplate = String.Format("Could not find original or default template for key '{2}' in portal {0} (default language {1}) for locale {4} in resource file {3}.", _portal.PortalID, _portal.DefaultLanguage, _notificationKey, ResourceFile, locale)
        End If
        If String.IsNullOrEmpty(_subjectTemplate) Then
            _subjectTemplate = String.Format("Could not find original or default template key '{0}'.", _notificationKey)
        End If
        ' get any repeat templates
        For Each m As Match In Regex.Matches(_bodyTemplate, Notification.glbRepeatTemplateRegex)
            If m.Success Then
                Dim RepeatTemplate As String = Localization.GetString(_portal.PortalID, _portal.DefaultLanguage, m.Groups(1).Value & ".RepeatTemplate", ResourceFile, locale)
                If String.IsNullOrEmpty(RepeatTemplate) Then
                    RepeatTemplate = String.Format(Localization.GetString(_portal.PortalID, _portal.DefaultLanguage, "ResourceNotFound", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources", locale), m.Groups(1).Value & ".RepeatTemplate", ResourceFile)
                End If
                ' A body naming the same repeat template twice keeps a single entry for it.
                _repeatTemplates(m.Groups(1).Value) = RepeatTemplate
            End If
        Next
    End Sub

#End Region

End Class
End Namespace
