Imports System.Web
Imports System.Web.UI.WebControls

Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Security.Roles
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization

Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Core8.Common
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Services.Mail
Imports Welnovel.DNN.Modules.DMX.UI

Namespace Apps
Partial Public Class Mail
    Inherits ModuleBase

#Region " Private Members "
    ''' <summary>
    ''' Cache for the parsed entry IDs; it stays Nothing until EntryList is first read, so the
    ''' request parameter is parsed at most once per page instance.
    ''' </summary>
    Private _entryList As List(Of Integer)
    ''' <summary>
    ''' Set by Page_Load when mailing is disabled or the user lacks permission. A new page instance
    ''' is built for each request and Page_Load runs before the button handlers, so cmdSend_Click
    ''' sees the value from the current request.
    ''' </summary>
    Private _isInError As Boolean = False

    ''' <summary>
    ''' Builds the ID list from the comma-separated "EntryList" request parameter, keeping only
    ''' items that start with "ent". For example, "ent12,ent7,f3" gives [12, 7]. If the value stays
    ''' empty, Split yields one empty item and the list is empty.
    ''' </summary>
    Public ReadOnly Property EntryList() As List(Of Integer)
        Get
            If _entryList Is Nothing Then
                _entryList = New List(Of Integer)
                Dim SelectedEntries As String = ""
                Common.CollectionReadExtensions.ReadValue(Request.Params, "EntryList", SelectedEntries)
                For Each EntryIdText As String In SelectedEntries.Split(","c)
                    If EntryIdText.StartsWith("ent") Then
                        ' Mid is 1-based, so position 4 skips the three-character "ent" prefix.
                        ' Integer.Parse throws if the remainder is not an integer, such as "entx".
                        _entryList.Add(Integer.Parse(Mid(EntryIdText, 4)))
                    End If
                Next
            End If

            Return _entryList
        End Get
    End Property

#End Region


#Region " Event Handlers "

    ''' <summary>
    ''' Checks permissions first, then fills the form only on the first request, and on every
    ''' request re-syncs the date controls and registers their client script. The permission
    ''' failures return early, so the date setup is skipped for them.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The starting date for the availability deadline. The default duration may extend it, or
        ' a date posted back may replace it.
        Dim Default_toDate As DateTime = Now

        If Not Settings.PortalSettings.EnableMailing Then
            Report(True, True, Localization.GetString("NoPermission", LocalResourceFile))
            _isInError = True
            Return
        End If

        ' God mode bypasses the MAILING permission check. Everyone else needs that permission.
        If (Not User.IsInGodMode) Then
            If Not User.HasPermission("MAILING") Then
                Report(True, True, Localization.GetString("NoPermission", LocalResourceFile))
                _isInError = True
                Return
            End If
        End If

        lblReport.Text = ""

        If Not IsPostBack Then

            'List of documents to send
            For Each entryID As Integer In EntryList
                ' Uses the same CanView and IsFile filter as cmdSend_Click, so the listed titles
                ' match the documents that will actually be attached or linked.
                Dim entry As EntryInfo = EntriesController.GetEntry(PortalId, entryID, Locale, True, False)
                If entry.CanView() And entry.IsFile Then
                    lblDocumentList.Text += String.Format("{0}<br />", HttpUtility.HtmlEncode(entry.Title))
                End If
            Next

            ' Removes each send method the portal disables. Items.Remove is given the result of
            ' FindByValue for "ATTACHMENT" or "LINK".
            If Not Settings.PortalSettings.EnableMailAttachment Then
                ddSendMethod.Items.Remove(ddSendMethod.Items.FindByValue("ATTACHMENT"))
            End If
            If Not Settings.PortalSettings.EnableMailLink Then
                ddSendMethod.Items.Remove(ddSendMethod.Items.FindByValue("LINK"))
            End If

            ' If both methods were removed, Report hides the form sections and disables Send.
            ' _isInError is not set on this path.
            If ddSendMethod.Items.Count = 0 Then
                Report(True, True, Localization.GetString("NoMethod", LocalResourceFile))
                Return
            End If

            'Labels for tabs
            ToTabUsers.Text = Localization.GetString("ToTabUsers", LocalResourceFile)
            ToTabFree.Text = Localization.GetString("ToTabFree", LocalResourceFile)
            ToTabRoles.Text = Localization.GetString("ToTabRoles", LocalResourceFile)

            'Hide users tab if disabled
            If Not Settings.PortalSettings.MailLinkShowUsers Then
                ToTabUsers.Visible = False
            End If

            'Get list of roles
            If Settings.PortalSettings.MailLinkShowRoles Then
                chkRoles.DataSource = RoleProvider.Instance.GetRoles(PortalId)
                chkRoles.DataBind()
            Else
                ToTabRoles.Visible = False
            End If

            'Hide Email address tab if disabled
            If Not Settings.PortalSettings.MailLinkShowFree Then
                ToTabFree.Visible = False
            End If

            ' Chooses the first visible tab in the order free addresses, users, roles. ToPages
            ' indices 0, 1 and 2 must stay paired with those tabs, or the shown page will not
            ' match the selected tab.
            If Settings.PortalSettings.MailLinkShowFree Then
                'Select one and set the Multipage to match it, so that the visible
                'page matches the selected one
                ToTabs.SelectedTab = ToTabFree
                ToPages.SelectedIndex = 0
            ElseIf Settings.PortalSettings.MailLinkShowUsers Then
                ToTabs.SelectedTab = ToTabUsers
                ToPages.SelectedIndex = 1
            Else
                ToTabs.SelectedTab = ToTabRoles
                ToPages.SelectedIndex = 2
            End If

            chkCCMe.Checked = True

            'Set availability
            If Settings.PortalSettings.MailUserCanChangeAvailability Then
                ' The measure is "y" for years, "m" for months or "w" for weeks; any other value
                ' counts days. For example, a duration of 2 with "w" gives now plus 14 days.
                Select Case Settings.PortalSettings.MailLinkDefaultDurationMeasure
                    Case "y"
                        Default_toDate = Default_toDate.AddYears(Settings.PortalSettings.MailLinkDefaultDuration)
                    Case "m"
                        Default_toDate = Default_toDate.AddMonths(Settings.PortalSettings.MailLinkDefaultDuration)
                    Case "w"
                        Default_toDate = Default_toDate.AddDays(Settings.PortalSettings.MailLinkDefaultDuration * 7)
                    Case Else
                        Default_toDate = Default_toDate.AddDays(Settings.PortalSettings.MailLinkDefaultDuration)
                End Select

                txtDownloads.Text = Settings.PortalSettings.MailLinkDefaultDownloads.ToString
            End If

            'Hide if LINK not selected
            If (ddSendMethod.SelectedValue <> "LINK") Then
                trAvailability.Visible = False
                trDownloads.Visible = False
            End If

        Else
            ' On postback, the date the user picked is kept. DateTime.MinValue is treated as no
            ' date picked, so the value computed earlier is used.
            If datePicker.SelectedDate <> DateTime.MinValue Then
                Default_toDate = datePicker.SelectedDate
            End If
        End If

        'Dates & Calendar
        datePicker.SelectedDate = Default_toDate
        ' The inline picker and the popup calendar are both set to the same date on every request,
        ' so they start in sync.
        datePopup.SelectedDate = Default_toDate
        datePopup.PopUpExpandControlId = imgCal.ClientID

        ' Clicking the calendar image copies the picker's date into the popup before showing it.
        imgCal.Attributes.Add("onclick", datePopup.ClientID & ".SetSelectedDate(" & datePicker.ClientID & ".GetSelectedDate());" & datePopup.ClientID & ".Show();")

        'Build date Picker and register clientScriptBlock
        Dim script As String = ""
        ' These client functions keep the two controls mirrored in both directions. They are built
        ' from the control ClientIDs, so they only work for the controls on this page.
        script &= "function onPickerChange(picker) {" & datePopup.ClientID & ".SetSelectedDate(picker.GetSelectedDate());}"
        script &= "function onCalendarChange(calendar) {" & datePicker.ClientID & ".SetSelectedDate(calendar.GetSelectedDate());}"
        ' Registering under the key "CalendarPickers" with the String type means a repeat
        ' registration on the same page is ignored.
        Page.ClientScript.RegisterClientScriptBlock(GetType(String), "CalendarPickers", "<script language=""javascript"" type=""text/javascript"">" & script & "</script>")


    End Sub

    Private Sub ddSendMethod_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddSendMethod.SelectedIndexChanged
        ' The availability and download rows are shown only when the user may change availability
        ' and LINK is chosen. Otherwise cmdSend_Click applies the portal defaults.
        If Settings.PortalSettings.MailUserCanChangeAvailability AndAlso ddSendMethod.SelectedValue = "LINK" Then
            trAvailability.Visible = True
            trDownloads.Visible = True
        Else
            trAvailability.Visible = False
            trDownloads.Visible = False
        End If

    End Sub

#Region " Multi-page control "

    ''' <summary>
    ''' Looks the user up by trimmed name. A miss reports in red but keeps the form usable. A hit
    ''' adds a "DisplayName (Username)" item whose value is the UserID, which cmdSend_Click parses
    ''' back. Duplicates are not checked here.
    ''' </summary>
    Private Sub cmdAddUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddUser.Click
        Dim strUsername As String = txtUsername.Text.Trim
        Dim u As UserInfo = UserController.GetUserByName(PortalId, strUsername)

        If u Is Nothing Then
            Report(False, True, Localization.GetString("UserNotFound", LocalResourceFile), HttpUtility.HtmlEncode(strUsername))
        Else
            lbUsers.Items.Add(New ListItem(String.Format("{0} ({1})", u.DisplayName, u.Username), u.UserID.ToString()))
            txtUsername.Text = ""
        End If
    End Sub

    Private Sub cmdRemoveUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemoveUser.Click
        ' Removes only the single SelectedItem. With nothing selected, the click does nothing.
        If Not lbUsers.SelectedItem Is Nothing Then
            lbUsers.Items.Remove(lbUsers.SelectedItem)
        End If
    End Sub


#End Region

    ''' <summary>
    ''' Picks a sender, checks the zip size, collects viewable files, then gathers recipients from
    ''' roles, users and free addresses, sets the deadline and message, sends, and shows the
    ''' Mailer's report.
    ''' </summary>
    Private Sub cmdSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSend.Click
        ' Blocks sending when the permission checks failed in this request's Page_Load.
        If _isInError Then Return

        Dim docMailer As Mailer
        ' Mail is sent as the portal administrator if the setting says so, otherwise as the
        ' current user. A missing administrator stops the send.
        If Settings.PortalSettings.MailUseAdminSender Then

            Dim admin As UserInfo = UserController.GetUserById(PortalId, PortalSettings.AdministratorId)

            If Not (admin Is Nothing) Then
                docMailer = New Mailer(admin)
            Else
                Report(True, True, Localization.GetString("NoPortalAdmin", LocalResourceFile))
                Return
            End If

        Else
            docMailer = New Mailer(UserInfo)
        End If

        ' The size check runs against the raw EntryList before filtering, and only for the
        ' attachment method.
        If ddSendMethod.SelectedValue = "ATTACHMENT" AndAlso EntryUtilities.IsTooBigToZip(PortalId, EntryList) Then
            Report(True, True, "Zip too big")
            Return
        End If

        'Get Entries to send
        For Each entryID As Integer In EntryList
            Dim entry As EntryInfo = EntriesController.GetEntry(PortalId, entryID, Locale, True, False)
            If entry.CanView() And entry.IsFile Then
                docMailer.DocumentsToSend.Add(entry)
            End If
        Next

        'Check if at least ONE document is included
        If docMailer.DocumentsToSend.Count = 0 Then
            Report(True, True, Localization.GetString("NoDocs", LocalResourceFile))
            Return
        End If

        'Get Roles
        If Settings.PortalSettings.MailLinkShowRoles Then
            For Each li As System.Web.UI.WebControls.ListItem In chkRoles.Items
                If li.Selected Then
                    ' Role members are fetched by the item's text, the role name. Only approved
                    ' members are added, and Contains keeps anyone already present from being
                    ' added twice.
                    For Each userForRole As UserInfo In DotNetNuke.Framework.ServiceLocator(Of DotNetNuke.Security.Roles.IRoleController, DotNetNuke.Security.Roles.RoleController).Instance.GetUsersByRole(PortalId, li.Text)
                        If userForRole.Membership.Approved And Not docMailer.Addressees.Contains(userForRole) Then
                            docMailer.Addressees.Add(userForRole)
                        End If
                    Next
                End If
            Next
        End If

        'Get Users 
        If Settings.PortalSettings.MailLinkShowUsers Then
            Dim selectedUserId As Integer
            Dim selectedUser As UserInfo

            For Each userItem As ListItem In lbUsers.Items
                ' Each list value is the UserID stored by cmdAddUser_Click. Users no longer found
                ' are skipped.
                selectedUserId = Integer.Parse(userItem.Value)
                selectedUser = UserController.GetUserById(PortalId, selectedUserId)
                If Not selectedUser Is Nothing And Not docMailer.Addressees.Contains(selectedUser) Then
                    docMailer.Addressees.Add(selectedUser)
                End If
            Next
        End If

        'Add Free addresses
        If Settings.PortalSettings.MailLinkShowFree Then
            Dim toAddresses() As String = txtTo.Text.Replace(vbCrLf, ";").Replace(",", ";").Split(";"c)
            For Each strAddress As String In toAddresses
                If Not strAddress.Trim = "" Then
                    docMailer.AddEmailAddress(strAddress)
                End If
            Next
        End If

        'Send copy to sender?
        docMailer.CcMe = chkCCMe.Checked

        ' This uses the same condition as the rows' visibility. Integer.Parse throws if
        ' txtDownloads does not hold an integer.
        If Settings.PortalSettings.MailUserCanChangeAvailability AndAlso ddSendMethod.SelectedValue = "LINK" Then
            docMailer.Deadline = datePicker.SelectedDate
            docMailer.MaxDownloads = Integer.Parse(txtDownloads.Text)
        Else
            ' Without user control, the deadline and download limit come from the portal defaults,
            ' using the same measure rules as Page_Load.
            Select Case Settings.PortalSettings.MailLinkDefaultDurationMeasure
                Case "y"
                    docMailer.Deadline = Now.AddYears(Settings.PortalSettings.MailLinkDefaultDuration)
                Case "m"
                    docMailer.Deadline = Now.AddMonths(Settings.PortalSettings.MailLinkDefaultDuration)
                Case "w"
                    docMailer.Deadline = Now.AddDays(Settings.PortalSettings.MailLinkDefaultDuration * 7)
                Case Else
                    docMailer.Deadline = Now.AddDays(Settings.PortalSettings.MailLinkDefaultDuration)
            End Select
            docMailer.MaxDownloads = Settings.PortalSettings.MailLinkDefaultDownloads
        End If
        docMailer.Subject = txtSubject.Text.Trim
        ' The body text is HTML-decoded before it goes to the Mailer.
        docMailer.Body = HttpUtility.HtmlDecode(txtBody.Text)
        docMailer.DownloadUrl = Urls.CorrectUrl("~/DesktopModules/Welnovel/DMX/API/Entries/Download")
        docMailer.ReplaceTokens = chkReplaceTokens.Checked

        ' Only "ATTACHMENT" and "LINK" send anything. Any other value skips sending but still
        ' shows the report.
        Select Case ddSendMethod.SelectedValue
            Case "ATTACHMENT"
                docMailer.SendWithAttachments()
            Case "LINK"
                docMailer.SendWithLinks()
        End Select

        ' Passing the report as an argument to "{0}" keeps any braces in it from being read as
        ' format placeholders. Line breaks become <br /> for the label.
        Report(True, False, "{0}", docMailer.SendReport.ToString.Replace("" & vbCrLf, "<br />"))
    End Sub

    ''' <summary>
    ''' Fills lblReport with the formatted message in a paragraph. It sets NormalRed only when
    ''' makeRed is true and otherwise leaves the CSS class unchanged. When hideUI is true, it hides
    ''' all four form sections and disables Send.
    ''' </summary>
    Private Sub Report(ByVal hideUI As Boolean, ByVal makeRed As Boolean, ByVal format As String, ByVal ParamArray args() As Object)
        lblReport.Text = String.Format("<p>{0}</p>", String.Format(format, args))
        If makeRed Then lblReport.CssClass = "NormalRed"

        If hideUI Then
            dshEmail.Visible = False
            dshOptions.Visible = False
            dshSendTo.Visible = False
            dshSendWhat.Visible = False
            tblEmail.Visible = False
            tblOptions.Visible = False
            tblSendTo.Visible = False
            tblSendWhat.Visible = False
            cmdSend.Enabled = False
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Passing False skips ending the response at once, so the rest of the page lifecycle still
        ' runs before the redirect reaches the browser.
        Response.Redirect(Urls.DMXUrl(Query.CollectionId, TabId, ModuleConfiguration.ModuleID), False)
    End Sub


#End Region


End Class
End Namespace
