' A host-only admin page that builds a zipped system-information report from the options ticked on
' screen, then either streams it to the browser or emails it to support along with the user's
' message. Both the view and send handlers call GenerateInfoFile first. It writes the report to
' the path returned by GetReportMapPath, and the later steps read that same file back, so the
' generation step must come first. Sending can also create a temporary host login, and its
' password is passed into the report settings. Page_Load fills in defaults only on the first
' request, so values the user edits survive postbacks.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Net.Mail
Imports DotNetNuke.Web.UI.WebControls

Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Services.Licensing
Imports Welnovel.DNN.Modules.DMX.Controls

Namespace Admin

Partial Public Class GetHelp
    Inherits AdminPanel

    ''' <summary>
    ''' Overrides the permission level the base panel requires, setting it to the host level.
    ''' </summary>
    Public Overrides ReadOnly Property RequiredPermission() As String
        Get
            Return "HOST"
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objcurrentLicense As License = LicenseController.GetCurrentLicense()
        If objcurrentLicense.Activated AndAlso (Not objcurrentLicense.IsTrialLicense) AndAlso objcurrentLicense.ServiceExceeded Then
        End If
        ' Defaults are set only on the first request so postbacks keep what the user entered.
        If Not IsPostBack Then
            txtEmail.Text = Me.UserInfo.Email
            ' The temporary host login expires 14 days from now by default; a page loaded on the
            ' 1st gives an expiry on the 15th.
            dpHostTimeout.SelectedDate = Now.AddDays(14)
            dpEventsStart.SelectedDate = Now.AddDays(-5)
            dpEventsEnd.SelectedDate = Now

            ' Stops the event window from starting in the future.
            dpEventsStart.MaxDate = Now
            txtUrl.Text = Me.PortalSettings.PortalAlias.HTTPAlias
        End If
    End Sub

    Private Sub chkEventLog_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkEventLog.CheckedChanged
        ' The event log options panel is shown only while its checkbox is ticked.
        pnlEventLog.Visible = chkEventLog.Checked
    End Sub

    Private Sub cmdReturn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReturn.Click
        ' Passing False lets the current response finish normally instead of ending it at once.
        Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(Me.TabId), False)
    End Sub

    Private Sub cmdView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdView.Click

        ' An empty password means GenerateInfoFile leaves out all host login details.
        GenerateInfoFile("")
        Response.Clear()
        ' Unbuffered output sends each chunk to the client as soon as it is written.
        Response.BufferOutput = False
        Response.ContentType = "application/zip"
        If Request.Browser.Browser = "IE" Then
            Response.AppendHeader("Content-Disposition", "attachment; filename=""SysInfo.zip""")
        Else
            Response.AppendHeader("Content-Disposition", "attachment; filename=""SysInfo.zip""")
        End If

        ' stream the file in chunks to avoid timeout and memory problems
        Using myStream As New FileStream(Welnovel.DNN.Modules.DMX.Services.SysInfo.Common.GetReportMapPath, _
                FileMode.Open, FileAccess.Read, FileShare.Delete)
            ' process the stream in chunks to avoid timeout and memory problems
            Dim chunkSize As Integer = 25000
            Dim buffer(chunkSize) As Byte
            Dim bytesRead As Integer

            ' Each pass reads up to 25000 bytes, and the final read returns 0, which ends the
            ' loop. A 60000-byte file is read as 25000, 25000, 10000 and then 0.
            Do
                ' read data from stream
                bytesRead = myStream.Read(buffer, 0, chunkSize)

                ' write data to output stream
                Response.OutputStream.Write(buffer, 0, bytesRead)
            Loop While bytesRead <> 0
        End Using
        Response.Flush()
        ' Ending the response keeps the page's own markup from being appended to the zip.
        Response.End()

    End Sub

    Private Sub cmdSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSend.Click
        Dim HostPassword As String = ""
        If chkCreateHost.Checked Then
            ' The login is created only when requested, and the password it returns is written
            ' into the report.
            HostPassword = Welnovel.DNN.Modules.DMX.Services.SysInfo.Common.CreateHostLogin(dpHostTimeout.SelectedDate)
        End If

        GenerateInfoFile(HostPassword)

        '------------------------------------------------------------
        'Send Email
        '------------------------------------------------------------
        Dim oMail As New System.Net.Mail.MailMessage(txtEmail.Text.Trim, "support@vendor.example")
        With oMail
            ' The sender is copied so they keep a record of the request.
            .CC.Add(txtEmail.Text.Trim)
            .SubjectEncoding = Encoding.UTF8
            .Subject = "Support Call from"
            .BodyEncoding = Encoding.UTF8
            .IsBodyHtml = False

            ' The HTML text is added as an alternate view, and its plain-text conversion becomes
            ' the main body.
            Dim html As AlternateView = AlternateView.CreateAlternateViewFromString(CStr(txtBody.Value), Nothing, System.Net.Mime.MediaTypeNames.Text.Html)
            .AlternateViews.Add(html)
            Dim plainText As String
            plainText = DotNetNuke.Services.Mail.Mail.ConvertToText(CStr(txtBody.Value))
            .Body = plainText
        End With

        ' Attaches the file just written by GenerateInfoFile under a fixed name.
        Dim sysInfoAttachment As New Attachment(Welnovel.DNN.Modules.DMX.Services.SysInfo.Common.GetReportMapPath)
        sysInfoAttachment.Name = "SysInfo.zip"
        oMail.Attachments.Add(sysInfoAttachment)

        Dim SendResult As String
        SendResult = Welnovel.DNN.Modules.DMX.Services.Notification.NotificationController.SendMail(Me.PortalId, oMail)
        ' SendMail returns an empty string on success; any other text is shown to the user.
        If SendResult <> "" Then
            'Failure
            Controls.Add(New LiteralControl(String.Format("<p class=""NormalRed"">Send mail returned the following: {0}</p>", SendResult)))
        Else
            'Success
            Controls.Add(New LiteralControl("<p class=""NormalRed"">Message sent to Welnovel</p>"))
        End If
    End Sub

    Private Sub GenerateInfoFile(ByVal hostPassword As String)
        Dim settings As New Welnovel.DNN.Modules.DMX.Services.SysInfo.InfoSettings
        With settings
            .ServerInfo = chkServerInfo.Checked
            .HostInfo = chkHostInfo.Checked
            .Configs = chkWebConfig.Checked
            .GeneralUsage = chkGenUsageInfo.Checked
            .FileSystem = chkFileSystem.Checked
            .EventLog = chkEventLog.Checked
            .EventsEnd = dpEventsEnd.SelectedDate
            .EventsStart = dpEventsStart.SelectedDate

            Try
                ' If the text is not a valid integer, such as "abc" or an empty box, CInt throws
                ' and MaxEvents keeps the default value from InfoSettings.
                .MaxEvents = CInt(txtNrEvents.Text.Trim)
            Catch
            End Try

            ' Host details are included only when the box is ticked and a password was actually
            ' created.
            If chkCreateHost.Checked And hostPassword <> "" Then
                .HostCreated = True
                .HostExpires = dpHostTimeout.SelectedDate
                .HostPassword = hostPassword
            End If
        End With

        ' Saves the report where the view and send handlers read it back.
        Welnovel.DNN.Modules.DMX.Services.SysInfo.Common.CreateAndSaveReport(settings)
    End Sub

End Class
End Namespace
