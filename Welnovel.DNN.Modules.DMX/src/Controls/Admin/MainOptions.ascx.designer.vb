Option Strict On
Option Explicit On


Namespace Controls.Admin
Partial Public Class MainOptions

    '''<summary>
    '''lblNotePortal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblNotePortal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''plVersions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plVersions As Global.System.Web.UI.UserControl

    '''<summary>
    '''txtVersions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtVersions As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblVersions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblVersions As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''valcompVersions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valcompVersions As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''valreqVersions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valreqVersions As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''plLockDuration control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plLockDuration As Global.System.Web.UI.UserControl

    '''<summary>
    '''ddLockDuration control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddLockDuration As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''plMaxZipSizeMb control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plMaxZipSizeMb As Global.System.Web.UI.UserControl

    '''<summary>
    '''txtMaxZipSizeMb control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMaxZipSizeMb As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblMaxZipSizeMb control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMaxZipSizeMb As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''valcompMaxZipSizeMb control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valcompMaxZipSizeMb As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''valreqMaxZipSizeMb control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valreqMaxZipSizeMb As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''plPermissionsOnlyByAdmin control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plPermissionsOnlyByAdmin As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkPermissionsOnlyByAdmin control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkPermissionsOnlyByAdmin As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plHidePermissionsWhenNoPermissions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plHidePermissionsWhenNoPermissions As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkHidePermissionsWhenNoPermissions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkHidePermissionsWhenNoPermissions As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plMoveKeepOldPermissions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plMoveKeepOldPermissions As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkMoveKeepOldPermissions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkMoveKeepOldPermissions As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plAuditEmail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plAuditEmail As Global.System.Web.UI.UserControl

    '''<summary>
    '''txtAuditEmail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtAuditEmail As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''plNotificationsFromAddress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plNotificationsFromAddress As Global.System.Web.UI.UserControl

    '''<summary>
    '''txtNotificationsFromAddress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtNotificationsFromAddress As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''plDefaultPortalAlias control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plDefaultPortalAlias As Global.System.Web.UI.UserControl

    '''<summary>
    '''ddDefaultPortalAlias control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddDefaultPortalAlias As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''plDefaultDMX control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plDefaultDMX As Global.System.Web.UI.UserControl

    '''<summary>
    '''ddDefaultDMX control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddDefaultDMX As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''plRemarksAsHtml control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plRemarksAsHtml As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkRemarksAsHtml control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkRemarksAsHtml As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''trAllowAllFileTypes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trAllowAllFileTypes As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''plAllowAllFileTypes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plAllowAllFileTypes As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkAllowAllFileTypes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkAllowAllFileTypes As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plShowEarlyFinish control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plShowEarlyFinish As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkShowEarlyFinish control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkShowEarlyFinish As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plIncludeAllUsersByDefault control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plIncludeAllUsersByDefault As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkIncludeAllUsersByDefault control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkIncludeAllUsersByDefault As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plQuickSearchTitleOnly control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plQuickSearchTitleOnly As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkQuickSearchTitleOnly control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkQuickSearchTitleOnly As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plAllowEmailMe control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plAllowEmailMe As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkAllowEmailMe control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkAllowEmailMe As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plUseGraveYard control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plUseGraveYard As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkUseGraveYard control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkUseGraveYard As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''trAllowAdminSyncFolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trAllowAdminSyncFolder As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''plAllowAdminSyncFolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plAllowAdminSyncFolder As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkAllowAdminSyncFolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkAllowAdminSyncFolder As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plUsePageGuide control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plUsePageGuide As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkUsePageGuide control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkUsePageGuide As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''dshPermissions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dshPermissions As Global.System.Web.UI.UserControl

    '''<summary>
    '''pnlPermissions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlPermissions As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ctlPermissions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlPermissions As Global.Welnovel.DNN.Modules.DMX.Security.Controls.ApplicationPermissionsGrid

    '''<summary>
    '''dshPermissionPermissions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dshPermissionPermissions As Global.System.Web.UI.UserControl

    '''<summary>
    '''pnlPermissionPermissions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlPermissionPermissions As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ctlPermissionPermissions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlPermissionPermissions As Global.Welnovel.DNN.Modules.DMX.Security.Controls.PermissionPermissionsGrid

    '''<summary>
    '''dshWebDAV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dshWebDAV As Global.System.Web.UI.UserControl

    '''<summary>
    '''tblWebDAV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblWebDAV As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''plEnableWebDAV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plEnableWebDAV As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkEnableWebDAV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkEnableWebDAV As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plWebDavHardDelete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plWebDavHardDelete As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkWebDavHardDelete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkWebDavHardDelete As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plWebDAVCookieTimeout control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plWebDAVCookieTimeout As Global.System.Web.UI.UserControl

    '''<summary>
    '''txtWebDAVCookieTimeout control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtWebDAVCookieTimeout As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''dshConfiguration control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dshConfiguration As Global.System.Web.UI.UserControl

    '''<summary>
    '''tblConfiguration control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblConfiguration As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''plDebug control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plDebug As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkDebug control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkDebug As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''dshThumbnails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dshThumbnails As Global.System.Web.UI.UserControl

    '''<summary>
    '''tblThumbnails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblThumbnails As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''plEnableThumbnails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plEnableThumbnails As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkThumbnails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkThumbnails As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plEnableCustomThumbnails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plEnableCustomThumbnails As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkCustomThumbnails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkCustomThumbnails As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plSecureThumbnails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plSecureThumbnails As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkSecureThumbnails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSecureThumbnails As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plThumbnailSize control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plThumbnailSize As Global.System.Web.UI.UserControl

    '''<summary>
    '''lblWidth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblWidth As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtThumbnailWidth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtThumbnailWidth As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valThumbnailWidth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valThumbnailWidth As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''lblHeight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblHeight As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtThumbnailHeight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtThumbnailHeight As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valThumbnailHeight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valThumbnailHeight As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''plThumbnailType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plThumbnailType As Global.System.Web.UI.UserControl

    '''<summary>
    '''ddThumbnailType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddThumbnailType As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''plThumbnailFormat control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plThumbnailFormat As Global.System.Web.UI.UserControl

    '''<summary>
    '''ddThumbnailFormat control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddThumbnailFormat As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''dshMailing control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dshMailing As Global.System.Web.UI.UserControl

    '''<summary>
    '''tblMailing control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblMailing As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''plEnableMailing control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plEnableMailing As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkEnableMailing control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkEnableMailing As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plMethods control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plMethods As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkMailMethodAttachment control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkMailMethodAttachment As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkMailMethodLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkMailMethodLink As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plMailUseAdminSender control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plMailUseAdminSender As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkMailUseAdminSender control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkMailUseAdminSender As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plUserCanChangeAvailability control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plUserCanChangeAvailability As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkUserCanChangeAvailability control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkUserCanChangeAvailability As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''plDuration control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plDuration As Global.System.Web.UI.UserControl

    '''<summary>
    '''txtDuration control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtDuration As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valDuration control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valDuration As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''reqDuration control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents reqDuration As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''plDurationMeasure control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plDurationMeasure As Global.System.Web.UI.UserControl

    '''<summary>
    '''ddDurationMeasure control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddDurationMeasure As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''plDownloads control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plDownloads As Global.System.Web.UI.UserControl

    '''<summary>
    '''txtDownloads control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtDownloads As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valDownloads control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valDownloads As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''reqDownloads control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents reqDownloads As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''plShowMailRecipients control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plShowMailRecipients As Global.System.Web.UI.UserControl

    '''<summary>
    '''chkShowUsers control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkShowUsers As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkShowRoles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkShowRoles As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkShowFree control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkShowFree As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''valSummary control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valSummary As Global.System.Web.UI.WebControls.ValidationSummary

    '''<summary>
    '''cmdUpdate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmdUpdate As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''cmdCancel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmdCancel As Global.System.Web.UI.WebControls.HyperLink
End Class
End Namespace
