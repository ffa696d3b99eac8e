' Sends portal entries by email, either as per-recipient download links backed by direct access
' keys or as one attached file. A Mailer is built for the sending user and filled through its
' properties and AddEmailAddress. Then SendWithLinks or SendWithAttachments is called. Each
' attempted message appends a line to SendReport, and each successful send is logged once per
' entry. Link mails create one key row per recipient and document through
' DirectAccessKeysController, which forwards each call to the data provider and maps result rows
' with CBO.
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Users
Namespace Services.Mail
    ''' <summary>
    ''' Static layer over DataProvider for direct access key rows; it adds no validation or caching
    ''' of its own.
    ''' </summary>
    Public Class DirectAccessKeysController
        ''' <summary>
        ''' Returns the provider's result unchanged; GetLinkList treats a result of 0 as a rejected
        ''' insert and retries with a new key.
        ''' </summary>
        Public Shared Function AddDirectAccessKey(ByVal objDirectAccessKey As DirectAccessKeyInfo) As Integer
            Return DataProvider.Instance().AddDirectAccessKey(objDirectAccessKey.PortalId, objDirectAccessKey.Downloads, objDirectAccessKey.Email, objDirectAccessKey.EntryId, objDirectAccessKey.Expires, objDirectAccessKey.Key, objDirectAccessKey.UserId)
        End Function
        Public Shared Function DirectAccess(ByVal PortalId As Integer, ByVal Key As String) As Integer
            Return DataProvider.Instance().DirectAccess(PortalId, Key)
        End Function
        Public Shared Sub DeleteDirectAccessKey(ByVal PortalId As Integer, ByVal Key As String)
            DataProvider.Instance().DeleteDirectAccessKey(PortalId, Key)
        End Sub
        Public Shared Sub CleanUpDirectAccessKeys()
            DataProvider.Instance().CleanUpDirectAccessKeys()
        End Sub
        Public Shared Function GetDirectAccessKeysByEntry(ByVal EntryId As Integer) As List(Of DirectAccessKeyInfo)
            ' Makes the same provider call as the paged overload, with start row 0, at most 1 row
            ' and an empty sort expression.
            Return CBO.FillCollection(Of DirectAccessKeyInfo)(DataProvider.Instance().GetDirectAccessKeysByEntry(EntryId, 0, 1, ""))
        End Function
        Public Shared Function GetDirectAccessKeysByEntry(ByVal EntryId As Integer, ByVal StartRowIndex As Integer, ByVal MaximumRows As Integer, ByVal OrderBy As String) As List(Of DirectAccessKeyInfo)
            Return CBO.FillCollection(Of DirectAccessKeyInfo)(DataProvider.Instance().GetDirectAccessKeysByEntry(EntryId, StartRowIndex, MaximumRows, OrderBy))
        End Function
    End Class
    Public Class Mailer
        ''' <summary>
        ''' The constructor replaces this default with the sender's portal, which then scopes user
        ''' lookups, key rows, logging and the send call.
        ''' </summary>
        Property PortalId As Integer = -1
        Property Sender As UserInfo = Nothing
        Property DocumentsToSend As New List(Of EntryInfo)
        Property Addressees As New List(Of UserInfo)
        Property EmailAddresses As New List(Of String)
        ''' <summary>
        ''' Initialised to the moment the Mailer is created and passed into every key built in
        ''' GetLinkList, so a later limit has to be set before SendWithLinks.
        ''' </summary>
        Property Deadline As Date = Now()
        ''' <summary>
        ''' Copied into each new key alongside Deadline.
        ''' </summary>
        Property MaxDownloads As Integer = 3
        Property Subject As String = ""
        Property Body As String = ""
        ''' <summary>
        ''' When True, the sender is copied on every message and so receives one copy per recipient.
        ''' </summary>
        Property CcMe As Boolean = True
        ''' <summary>
        ''' Start of every link href; the portal id and key are appended as query parameters.
        ''' </summary>
        Property DownloadUrl As String = ""
        ''' <summary>
        ''' Controls token replacement of both subject and body in both send methods.
        ''' </summary>
        Property ReplaceTokens As Boolean = True
        ''' <summary>
        ''' Holds one line per attempted message, success or error, and is never cleared by this
        ''' class, so repeated sends keep appending.
        ''' </summary>
        Property SendReport As New Text.StringBuilder

        ''' <summary>
        ''' sendingUser must not be Nothing; its portal scopes all later work and its email is the
        ''' From address.
        ''' </summary>
        Public Sub New(sendingUser As UserInfo)
            PortalId = sendingUser.PortalID
            Sender = sendingUser
        End Sub
        ''' <summary>
        ''' A portal user with this email gets per-user tokens and user-bound keys, and only the
        ''' first match is used. An address with no account goes to EmailAddresses instead.
        ''' </summary>
        Public Sub AddEmailAddress(email As String)
            Dim totalRecords As Integer = 0
            Dim users As ArrayList = UserController.GetUsersByEmail(PortalId, email, 0, 1, totalRecords)
            If users.Count > 0 Then
                Addressees.Add(users(0))
            Else
                EmailAddresses.Add(email)
            End If
        End Sub
        ''' <summary>
        ''' Each user addressee and each raw address gets its own message with freshly created keys,
        ''' so two addressees and three documents produce six key rows and two messages.
        ''' </summary>
        Public Sub SendWithLinks()
            Dim tokenReplace As New DotNetNuke.Services.Tokens.TokenReplace
            ' Stays equal to Subject when ReplaceTokens is False.
            Dim newSubject = Subject
            For Each addressee In Addressees
                'Create Links
                Dim links As String = GetLinkList(addressee)
                Dim newBody As String = Body
                ' A [LINK] placeholder in Body marks where the link list goes; without one, the
                ' list is appended after a line break.
                If newBody.Contains("[LINK]") Then
                    newBody = newBody.Replace("[LINK]", links)
                Else
                    newBody += "<br />" & links
                End If
                ' Tokens are resolved after the links are inserted, against the addressee's
                ' account.
                If ReplaceTokens Then
                    tokenReplace.User = addressee
                    newSubject = tokenReplace.ReplaceEnvironmentTokens(Subject)
                    newBody = tokenReplace.ReplaceEnvironmentTokens(newBody)
                End If
                Dim objMessage As New Net.Mail.MailMessage(Sender.Email, addressee.Email)
                With objMessage
                    .SubjectEncoding = Text.Encoding.UTF8
                    .Subject = DotNetNuke.Common.Utilities.HtmlUtils.StripWhiteSpace(newSubject, True)
                    .BodyEncoding = Text.Encoding.UTF8
                    ' The plain-text Body is converted from the HTML, and the HTML is added as an
                    ' alternate view, so the mail client can choose either rendering.
                    .IsBodyHtml = False
                    Dim htmlView = Net.Mail.AlternateView.CreateAlternateViewFromString(newBody, Nothing, "text/html")
                    .AlternateViews.Add(htmlView)
                    Dim plainText = DotNetNuke.Services.Mail.Mail.ConvertToText(newBody)
                    .Body = plainText
                    If CcMe Then .CC.Add(Sender.Email)
                End With
                ' An empty string from SendMail means success; any other text is recorded as the
                ' error, and no logs are written for that message.
                Dim sendResult As String = Notification.NotificationController.SendMail(PortalId, objMessage)
                If Not sendResult = "" Then
                    SendReport.AppendFormat("Error sending document to {0}: {1}" & vbCrLf, addressee.Email, sendResult)
                Else
                    SendReport.AppendFormat("Sent document to {0}" & vbCrLf, addressee.Email)
                    For Each e As EntryInfo In DocumentsToSend
                        ' On success, two log rows are written per document: one for the sender's
                        ' send and one for the recipient's receipt.
                        LoggingController.Log(PortalId, e.EntryId, Sender.UserID, "MailLink")
                        LoggingController.Log(PortalId, e.EntryId, addressee.UserID, "ReceiveLink")
                    Next
                End If
            Next
            ' Raw addresses have no account, so tokens are resolved against the sender, and the
            ' subject is computed once for all of them.
            If ReplaceTokens Then
                tokenReplace.User = Sender
                newSubject = tokenReplace.ReplaceEnvironmentTokens(Subject)
            Else
                newSubject = Subject
            End If
            For Each addressee As String In EmailAddresses
                'Create Links
                Dim links As String = GetLinkList(addressee)
                Dim newBody As String = Body
                If newBody.Contains("[LINK]") Then
                    newBody = newBody.Replace("[LINK]", links)
                Else
                    newBody += "<br />" & links
                End If
                ' tokenReplace.User is still the sender set above when this runs.
                If ReplaceTokens Then newBody = tokenReplace.ReplaceEnvironmentTokens(newBody)
                Dim objMessage As New Net.Mail.MailMessage(Sender.Email, addressee)
                With objMessage
                    .SubjectEncoding = Text.Encoding.UTF8
                    .Subject = DotNetNuke.Common.Utilities.HtmlUtils.StripWhiteSpace(newSubject, True)
                    .BodyEncoding = Text.Encoding.UTF8
                    .IsBodyHtml = False
                    Dim htmlView = Net.Mail.AlternateView.CreateAlternateViewFromString(newBody, Nothing, "text/html")
                    .AlternateViews.Add(htmlView)
                    Dim plainText = DotNetNuke.Services.Mail.Mail.ConvertToText(newBody)
                    .Body = plainText
                    If CcMe Then .CC.Add(Sender.Email)
                End With
                Dim sendResult As String = Notification.NotificationController.SendMail(PortalId, objMessage)
                If Not sendResult = "" Then
                    SendReport.AppendFormat("Error sending document to {0}: {1}" & vbCrLf, addressee, sendResult)
                Else
                    SendReport.AppendFormat("Sent document to {0}" & vbCrLf, addressee)
                    ' Only the sender's MailLink is logged here, because there is no recipient
                    ' user id.
                    For Each e As EntryInfo In DocumentsToSend
                        LoggingController.Log(PortalId, e.EntryId, Sender.UserID, "MailLink")
                    Next
                End If
            Next
        End Sub
        ''' <summary>
        ''' Stores one key per document for this user and returns an HTML fragment with one anchor
        ''' per document, showing its title and followed by a line break.
        ''' </summary>
        Private Function GetLinkList(addressee As UserInfo) As String 'Create Links
            Dim links As New Text.StringBuilder
            For Each doc In DocumentsToSend
                Dim dak As New DirectAccessKeyInfo(PortalId, Globals.RandomString(100, 150), MaxDownloads, addressee.Email, doc.EntryId, Deadline, addressee.UserID)
                Dim index As Integer = DirectAccessKeysController.AddDirectAccessKey(dak)
                ' A result of 0 is taken as a rejected insert, so a new random key is generated
                ' and the insert is repeated until a nonzero value comes back.
                While index = 0
                    dak.Key = Globals.RandomString(70, 100)
                    index = DirectAccessKeysController.AddDirectAccessKey(dak)
                End While
                ' The link uses dak.Key after any retries, so it carries the key that was last
                ' submitted.
                links.AppendFormat("<a href=""{0}?PortalId={1}&key={2}"">{3}</a><br />", DownloadUrl, PortalId, dak.Key, doc.Title)
            Next
            Return links.ToString()
        End Function
        ''' <summary>
        ''' Same as the user overload, except that the key records only the address, with user id
        ''' -1.
        ''' </summary>
        Private Function GetLinkList(addressee As String) As String 'Create Links
            Dim links As New Text.StringBuilder
            For Each doc In DocumentsToSend
                Dim dak As New DirectAccessKeyInfo(PortalId, Globals.RandomString(100, 150), MaxDownloads, addressee, doc.EntryId, Deadline, -1)
                Dim index As Integer = DirectAccessKeysController.AddDirectAccessKey(dak)
                While index = 0
                    dak.Key = Globals.RandomString(100, 150)
                    index = DirectAccessKeysController.AddDirectAccessKey(dak)
                End While
                links.AppendFormat("<a href=""{0}?PortalId={1}&key={2}"">{3}</a><br />", DownloadUrl, PortalId, dak.Key, doc.Title)
            Next
            Return links.ToString()
        End Function
        ''' <summary>
        ''' Builds one temporary file up front and attaches it to every message; no links or keys
        ''' are created. DocumentsToSend must not be empty, because with no entries the else branch
        ''' reads item 0 and throws.
        ''' </summary>
        Public Sub SendWithAttachments()
            Dim tempFile As String = ""
            Dim viewFilename As String = ""
            ' Several entries are zipped into one archive named Files.zip in the mail, while a
            ' single entry is written to a temp path and shown under its original file name.
            If DocumentsToSend.Count > 1 Then
                Dim EntryIds As New List(Of Integer)
                For Each e As EntryInfo In DocumentsToSend
                    EntryIds.Add(e.EntryId)
                Next
                tempFile = Compression.ZipUp(PortalId, -1, EntryIds, False)
                viewFilename = "Files.zip"
            Else
                tempFile = Globals.GetTempFilepath(PortalId)
                tempFile = EntryUtils.SaveEntryToDisk(DocumentsToSend(0), tempFile)
                viewFilename = DocumentsToSend(0).OriginalFileName
            End If
            Dim tokenReplace As New DotNetNuke.Services.Tokens.TokenReplace
            Dim newSubject = Subject
            Dim newBody = Body
            For Each addressee In Addressees
                ' Unlike SendWithLinks, the body is token-replaced from Body for each addressee,
                ' with no [LINK] handling.
                If ReplaceTokens Then
                    tokenReplace.User = addressee
                    newSubject = tokenReplace.ReplaceEnvironmentTokens(Subject)
                    newBody = tokenReplace.ReplaceEnvironmentTokens(Body)
                End If
                Dim objMessage As New Net.Mail.MailMessage(Sender.Email, addressee.Email)
                ' A separate Attachment is opened on the same temp file for each message, and Name
                ' overrides the file name on disk.
                Dim attachFile As New Net.Mail.Attachment(tempFile) With {.Name = viewFilename}
                With objMessage
                    .SubjectEncoding = Text.Encoding.UTF8
                    .Subject = DotNetNuke.Common.Utilities.HtmlUtils.StripWhiteSpace(newSubject, True)
                    .BodyEncoding = Text.Encoding.UTF8
                    .IsBodyHtml = False
                    Dim htmlView = Net.Mail.AlternateView.CreateAlternateViewFromString(newBody, Nothing, "text/html")
                    .AlternateViews.Add(htmlView)
                    Dim plainText = DotNetNuke.Services.Mail.Mail.ConvertToText(newBody)
                    .Body = plainText
                    If CcMe Then .CC.Add(Sender.Email)
                    .Attachments.Add(attachFile)
                End With
                Dim sendResult As String = Notification.NotificationController.SendMail(PortalId, objMessage)
                If Not sendResult = "" Then
                    SendReport.AppendFormat("Error sending document to {0}: {1}" & vbCrLf, addressee.Email, sendResult)
                Else
                    SendReport.AppendFormat("Sent document to {0}" & vbCrLf, addressee.Email)
                    For Each e As EntryInfo In DocumentsToSend
                        ' Success is logged once per entry, as MailDoc for the sender and
                        ' ReceiveDoc for the user addressee.
                        LoggingController.Log(PortalId, e.EntryId, Sender.UserID, "MailDoc")
                        LoggingController.Log(PortalId, e.EntryId, addressee.UserID, "ReceiveDoc")
                    Next
                End If
            Next
            ' For raw addresses, subject and body are resolved once against the sender and reused
            ' for every message.
            If ReplaceTokens Then
                tokenReplace.User = Sender
                newSubject = tokenReplace.ReplaceEnvironmentTokens(Subject)
                newBody = tokenReplace.ReplaceEnvironmentTokens(Body)
            End If
            For Each addressee As String In EmailAddresses
                Dim objMessage As New Net.Mail.MailMessage(Sender.Email, addressee)
                Dim attachFile As New Net.Mail.Attachment(tempFile) With {.Name = viewFilename}
                With objMessage
                    .SubjectEncoding = Text.Encoding.UTF8
                    .Subject = DotNetNuke.Common.Utilities.HtmlUtils.StripWhiteSpace(newSubject, True)
                    .BodyEncoding = Text.Encoding.UTF8
                    .IsBodyHtml = False
                    Dim htmlView = Net.Mail.AlternateView.CreateAlternateViewFromString(newBody, Nothing, "text/html")
                    .AlternateViews.Add(htmlView)
                    Dim plainText = DotNetNuke.Services.Mail.Mail.ConvertToText(newBody)
                    .Body = plainText
                    If CcMe Then .CC.Add(Sender.Email)
                    .Attachments.Add(attachFile)
                End With
                Dim sendResult As String = Notification.NotificationController.SendMail(PortalId, objMessage)
                If Not sendResult = "" Then
                    SendReport.AppendFormat("Error sending document to {0}: {1}" & vbCrLf, addressee, sendResult)
                Else
                    SendReport.AppendFormat("Sent document to {0}" & vbCrLf, addressee)
                    For Each e As EntryInfo In DocumentsToSend
                        LoggingController.Log(PortalId, e.EntryId, Sender.UserID, "MailDoc")
                    Next
                End If
            Next
            ' The temp file is removed after all sends, and any exception from the delete is
            ' swallowed so the method still completes.
            Try
                IO.File.Delete(tempFile)
            Catch ex As Exception
            End Try
        End Sub
    End Class
End Namespace
