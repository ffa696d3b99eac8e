' The admin panel copies portal-level module settings, plus host settings for superusers, into
' form controls on first load and writes them back on update. Page_Load binds the module-instance
' and portal-alias dropdowns before calling LoadStandardSettings, because that method selects
' saved values by looking them up among the bound items. cmdUpdateOptions_Click reads every
' control back, saves the portal settings, both permission grids and, for superusers, the host
' Debug flag, then redirects. Rows that only superusers may edit are hidden for everyone else, and
' their values are skipped on save.
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Security.Permissions
Imports Welnovel.DNN.Modules.DMX.Security.ApplicationPermissions
Imports Welnovel.DNN.Modules.DMX.Services.Thumbnails
Imports DotNetNuke.Common
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Framework.JavaScriptLibraries
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Security

Namespace Controls.Admin
Partial Public Class MainOptions
    Inherits AdminPanel

#Region " Properties "

    ''' <summary>
    ''' Fixed permission key that this panel reports to its AdminPanel base.
    ''' </summary>
    Public Overrides ReadOnly Property RequiredPermission() As String
        Get
            Return "ADMIN"
        End Get
    End Property

#End Region

#Region "Event Handlers"

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try

            ' Sits outside the IsPostBack check, so the striping script is injected on every
            ' request, postbacks included.
            Common.Globals.InjectJqueryTableStriping(Me.Page, "PermissionsGrid", "alt") ' to set alt classes at client page load...

            JavaScript.RequestRegistration(CommonJs.jQuery)

            ' Binding and loading happen only on the first request; on postback the controls keep
            ' their posted values, and rebinding here would overwrite the user's edits before the
            ' update handler reads them.
            If (Not Page.IsPostBack) Then
                cmdCancel.NavigateUrl = DotNetNuke.Common.Globals.NavigateURL(TabId)
                ' Lists this portal's module instances of the "Welnovel\DMX" definition, so the
                ' default-module dropdown can only offer existing instances.
                ddDefaultDMX.DataSource = DNNModuleController.GetModuleInstancesByDefinition(PortalId, "Welnovel\DMX")
                ddDefaultDMX.DataBind()
                ddDefaultPortalAlias.DataSource = PortalAliasController.Instance.GetPortalAliasesByPortalId(Me.PortalId)
                ddDefaultPortalAlias.DataBind()
                ' The save handler writes AllowAdminSyncFolder and AllowAllFileTypes only for
                ' superusers, so hiding these rows matches what non-superusers can actually
                ' change.
                If (Not UserInfo.IsSuperUser) Then
                    dshConfiguration.Visible = False
                    tblConfiguration.Visible = False
                    trAllowAdminSyncFolder.Visible = False
                    trAllowAllFileTypes.Visible = False
                End If


                ' Must run after both DataBind calls above, since it selects saved values with
                ' FindByValue on the bound items.
                LoadStandardSettings()
            End If

        Catch exc As Exception
            ' Any exception during loading, including one thrown by LoadStandardSettings, is
            ' passed to the DNN module load exception handler instead of breaking the page.
            Exceptions.ProcessModuleLoadException(Me, exc)

        End Try

    End Sub

    Private Sub cmdUpdateOptions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdUpdate.Click
        ' The conversions below assume the validators accepted the text; CInt and Integer.Parse
        ' throw on non-numeric input.
        If Page.IsValid Then
            ' update settings
            Settings.PortalSettings.Versions = CInt(txtVersions.Text)
            Settings.PortalSettings.MaxZipSizeMb = CInt(txtMaxZipSizeMb.Text)
            Settings.PortalSettings.AuditEmail = txtAuditEmail.Text.Trim
            Settings.PortalSettings.EnableWebDAV = chkEnableWebDAV.Checked
            Settings.PortalSettings.WebDavHardDelete = chkWebDavHardDelete.Checked
            Settings.PortalSettings.WebDAVCookieTimeout = Integer.Parse(txtWebDAVCookieTimeout.Text.Trim)
            Settings.PortalSettings.PermissionsOnlyByAdmin = chkPermissionsOnlyByAdmin.Checked
            Settings.PortalSettings.HidePermissionsWhenNoPermissions = chkHidePermissionsWhenNoPermissions.Checked
            Settings.PortalSettings.MoveKeepOldPermissions = chkMoveKeepOldPermissions.Checked
            ' Dropdown values must be TimeSpan strings, such as "00:30:00", because
            ' LoadStandardSettings selects the item by LockDuration.ToString.
            Settings.PortalSettings.LockDuration = TimeSpan.Parse(ddLockDuration.SelectedValue)
            Settings.PortalSettings.DefaultDMXModuleId = CInt(ddDefaultDMX.SelectedValue)
            Settings.PortalSettings.RemarksAsHtml = chkRemarksAsHtml.Checked
            Settings.PortalSettings.ShowEarlyFinish = chkShowEarlyFinish.Checked
            Settings.PortalSettings.QuickSearchTitleOnly = chkQuickSearchTitleOnly.Checked

            ' For non-superusers these two settings keep whatever value they had before the save.
            If UserInfo.IsSuperUser Then
                Settings.PortalSettings.AllowAdminSyncFolder = chkAllowAdminSyncFolder.Checked
                Settings.PortalSettings.AllowAllFileTypes = chkAllowAllFileTypes.Checked
            End If
            Settings.PortalSettings.AllowEmailMe = chkAllowEmailMe.Checked
            Settings.PortalSettings.DefaultPortalAlias = ddDefaultPortalAlias.SelectedValue
            Settings.PortalSettings.UseGraveYard = chkUseGraveYard.Checked
            Settings.PortalSettings.IncludeAllUsersByDefault = chkIncludeAllUsersByDefault.Checked


            Settings.PortalSettings.EnableThumbnails = chkThumbnails.Checked
            Settings.PortalSettings.EnableCustomThumbnails = chkCustomThumbnails.Checked
            Settings.PortalSettings.SecureThumbnails = chkSecureThumbnails.Checked
            Settings.PortalSettings.ThumbnailWidth = Integer.Parse(txtThumbnailWidth.Text)
            ' A zero or negative width falls back to 80, so entering 0 or -5 saves 80; the height
            ' below follows the same rule.
            If Settings.PortalSettings.ThumbnailWidth < 1 Then Settings.PortalSettings.ThumbnailWidth = 80
            Settings.PortalSettings.ThumbnailHeight = Integer.Parse(txtThumbnailHeight.Text)
            If Settings.PortalSettings.ThumbnailHeight < 1 Then Settings.PortalSettings.ThumbnailHeight = 80

            ' Parses the enum by name, which matches the load side, where the item is found by
            ' ThumbnailType.ToString.
            Settings.PortalSettings.ThumbnailType = CType([Enum].Parse(GetType(ThumbnailType), ddThumbnailType.SelectedValue), ThumbnailType)

            Settings.PortalSettings.ThumbnailFormat = ddThumbnailFormat.SelectedValue

            Settings.PortalSettings.EnableMailing = chkEnableMailing.Checked
            Settings.PortalSettings.EnableMailAttachment = chkMailMethodAttachment.Checked
            Settings.PortalSettings.EnableMailLink = chkMailMethodLink.Checked
            Settings.PortalSettings.MailUseAdminSender = chkMailUseAdminSender.Checked
            Settings.PortalSettings.MailUserCanChangeAvailability = chkUserCanChangeAvailability.Checked
            Settings.PortalSettings.MailLinkDefaultDuration = Integer.Parse(txtDuration.Text)
            Settings.PortalSettings.MailLinkDefaultDurationMeasure = ddDurationMeasure.SelectedValue
            Settings.PortalSettings.MailLinkDefaultDownloads = Integer.Parse(txtDownloads.Text)
            Settings.PortalSettings.MailLinkShowUsers = chkShowUsers.Checked
            Settings.PortalSettings.MailLinkShowRoles = chkShowRoles.Checked
            Settings.PortalSettings.MailLinkShowFree = chkShowFree.Checked

            Settings.PortalSettings.UsePageGuide = chkUsePageGuide.Checked

            Settings.PortalSettings.NotificationsFromAddress = txtNotificationsFromAddress.Text.Trim

            ' Called once, after every portal property has been assigned, so all changes are
            ' persisted together; the permission grids are saved separately below.
            Settings.PortalSettings.UpdateSettings()

            ApplicationPermissionsController.SetApplicationPermissions(ctlPermissions.Permissions)

            PermissionPermissionsController.SetPermissionPermissions(ctlPermissionPermissions.Permissions)

            ' Mirrors the load side: only a superuser's page has chkDebug filled from host
            ' settings, so only a superuser's save writes it back.
            If UserInfo.IsSuperUser Then
                With Settings.HostSettings
                    .Debug = chkDebug.Checked
                    .UpdateSettings()
                End With
            End If

            Common.Configuration.Touch()

            ' Passing False stops Redirect from ending the response with a thread abort, so the
            ' rest of the request still completes.
            Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(), False)
        End If
    End Sub

#End Region

#Region " Private "

    Private Sub LoadStandardSettings()

        Try
            ' If the stored alias is not among the bound items, FindByValue returns Nothing and
            ' setting Selected throws; the empty catch leaves the dropdown's default selection in
            ' place.
            ddDefaultPortalAlias.Items.FindByValue(Settings.PortalSettings.DefaultPortalAlias).Selected = True
        Catch ex As Exception

        End Try

        txtVersions.Text = CStr(Settings.PortalSettings.Versions)
        txtMaxZipSizeMb.Text = CStr(Settings.PortalSettings.MaxZipSizeMb)
        chkPermissionsOnlyByAdmin.Checked = Settings.PortalSettings.PermissionsOnlyByAdmin
        chkHidePermissionsWhenNoPermissions.Checked = Settings.PortalSettings.HidePermissionsWhenNoPermissions
        chkMoveKeepOldPermissions.Checked = Settings.PortalSettings.MoveKeepOldPermissions
        txtAuditEmail.Text = Settings.PortalSettings.AuditEmail
        chkEnableWebDAV.Checked = Settings.PortalSettings.EnableWebDAV
        chkWebDavHardDelete.Checked = Settings.PortalSettings.WebDavHardDelete
        txtWebDAVCookieTimeout.Text = Settings.PortalSettings.WebDAVCookieTimeout.ToString
        chkRemarksAsHtml.Checked = Settings.PortalSettings.RemarksAsHtml
        chkAllowAllFileTypes.Checked = Settings.PortalSettings.AllowAllFileTypes
        chkShowEarlyFinish.Checked = Settings.PortalSettings.ShowEarlyFinish
        chkQuickSearchTitleOnly.Checked = Settings.PortalSettings.QuickSearchTitleOnly
        chkAllowAdminSyncFolder.Checked = Settings.PortalSettings.AllowAdminSyncFolder
        chkAllowEmailMe.Checked = Settings.PortalSettings.AllowEmailMe
        chkIncludeAllUsersByDefault.Checked = Settings.PortalSettings.IncludeAllUsersByDefault
        chkUseGraveYard.Checked = Settings.PortalSettings.UseGraveYard


        chkThumbnails.Checked = Settings.PortalSettings.EnableThumbnails
        chkCustomThumbnails.Checked = Settings.PortalSettings.EnableCustomThumbnails
        chkSecureThumbnails.Checked = Settings.PortalSettings.SecureThumbnails
        txtThumbnailWidth.Text = Settings.PortalSettings.ThumbnailWidth.ToString
        txtThumbnailHeight.Text = Settings.PortalSettings.ThumbnailHeight.ToString
        ' Unlike the guarded lookups, this one has no try block, so a stored type missing from the
        ' list raises out of this method into Page_Load's handler.
        ddThumbnailType.Items.FindByValue(Settings.PortalSettings.ThumbnailType.ToString).Selected = True

        ' Clearing first keeps at most one selected item, because a DropDownList with two selected
        ' items fails when it renders.
        ddLockDuration.ClearSelection()
        Try
            ' Matching depends on the item values using the same text form that TimeSpan.ToString
            ' produces, for example "01:00:00" for one hour.
            ddLockDuration.Items.FindByValue(Settings.PortalSettings.LockDuration.ToString).Selected = True
        Catch ex As Exception

        End Try

        Try
            ' The module id is compared as text against the ModuleID values bound in Page_Load; an
            ' id whose instance no longer exists leaves the default selection.
            ddDefaultDMX.Items.FindByValue(Settings.PortalSettings.DefaultDMXModuleId.ToString).Selected = True
        Catch ex As Exception

        End Try

        Try
            ddThumbnailFormat.Items.FindByValue(Settings.PortalSettings.ThumbnailFormat).Selected = True
        Catch ex As Exception

        End Try

        chkEnableMailing.Checked = Settings.PortalSettings.EnableMailing
        chkMailMethodAttachment.Checked = Settings.PortalSettings.EnableMailAttachment
        chkMailMethodLink.Checked = Settings.PortalSettings.EnableMailLink
        chkMailUseAdminSender.Checked = Settings.PortalSettings.MailUseAdminSender
        chkUserCanChangeAvailability.Checked = Settings.PortalSettings.MailUserCanChangeAvailability
        txtDuration.Text = Settings.PortalSettings.MailLinkDefaultDuration.ToString
        ' Also unguarded: a measure value missing from the dropdown raises out of this method,
        ' just like the thumbnail type lookup.
        ddDurationMeasure.Items.FindByValue(Settings.PortalSettings.MailLinkDefaultDurationMeasure).Selected = True
        txtDownloads.Text = Settings.PortalSettings.MailLinkDefaultDownloads.ToString
        chkShowUsers.Checked = Settings.PortalSettings.MailLinkShowUsers
        chkShowRoles.Checked = Settings.PortalSettings.MailLinkShowRoles
        chkShowFree.Checked = Settings.PortalSettings.MailLinkShowFree

        chkUsePageGuide.Checked = Settings.PortalSettings.UsePageGuide

        txtNotificationsFromAddress.Text = Settings.PortalSettings.NotificationsFromAddress

        ' For non-superusers the checkbox is left at its markup default, and the save handler
        ' never reads it for them.
        If UserInfo.IsSuperUser Then chkDebug.Checked = Settings.HostSettings.Debug

        ' Both permission grids are loaded for the current portal and written back as whole sets
        ' by the update handler.
        ctlPermissions.Permissions = ApplicationPermissionsController.GetApplicationPermissions(PortalId)

        ctlPermissionPermissions.Permissions = PermissionPermissionsController.GetPermissionPermissions(PortalId)
    End Sub


#End Region

End Class
End Namespace
