<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Controls.Admin.MainOptions" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="dmxsec" Namespace="Welnovel.DNN.Modules.DMX.Security.Controls" Assembly="Welnovel.DNN.Modules.DMX.Core" %>
<p><asp:Label ID="lblNotePortal" runat="server" CssClass="Normal" resourcekey="lblNotePortal" /></p>
<asp:ValidationSummary ID="valSummary" runat="server" CssClass="NormalRed" DisplayMode="BulletList" />
<table class="dmxForm">
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plVersions" runat="server" ControlName="txtVersions" ResourceKey="plVersions" Suffix=":" /></td>
            <td><asp:TextBox ID="txtVersions" runat="server" Width="60" /> <asp:Label ID="lblVersions" runat="server" CssClass="Normal" resourcekey="lblVersions" /> <asp:CompareValidator ID="valcompVersions" runat="server" ControlToValidate="txtVersions" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" CssClass="NormalRed" resourcekey="valNumber" ErrorMessage="Enter a whole number." /> <asp:RequiredFieldValidator ID="valreqVersions" runat="server" ControlToValidate="txtVersions" Display="Dynamic" CssClass="NormalRed" resourcekey="valRequired" ErrorMessage="A value is required." /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plLockDuration" runat="server" ControlName="ddLockDuration" ResourceKey="plLockDuration" Suffix=":" /></td>
            <td><asp:DropDownList ID="ddLockDuration" runat="server"><asp:ListItem Value="00:15:00">15 minutes</asp:ListItem><asp:ListItem Value="01:00:00">1 hour</asp:ListItem><asp:ListItem Value="04:00:00">4 hours</asp:ListItem><asp:ListItem Value="12:00:00">12 hours</asp:ListItem><asp:ListItem Value="1.00:00:00">1 day</asp:ListItem><asp:ListItem Value="7.00:00:00">1 week</asp:ListItem></asp:DropDownList></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plMaxZipSizeMb" runat="server" ControlName="txtMaxZipSizeMb" ResourceKey="plMaxZipSizeMb" Suffix=":" /></td>
            <td><asp:TextBox ID="txtMaxZipSizeMb" runat="server" Width="60" /> <asp:Label ID="lblMaxZipSizeMb" runat="server" CssClass="Normal" resourcekey="lblMaxZipSizeMb" /> <asp:CompareValidator ID="valcompMaxZipSizeMb" runat="server" ControlToValidate="txtMaxZipSizeMb" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" CssClass="NormalRed" resourcekey="valNumber" ErrorMessage="Enter a whole number." /> <asp:RequiredFieldValidator ID="valreqMaxZipSizeMb" runat="server" ControlToValidate="txtMaxZipSizeMb" Display="Dynamic" CssClass="NormalRed" resourcekey="valRequired" ErrorMessage="A value is required." /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plPermissionsOnlyByAdmin" runat="server" ControlName="chkPermissionsOnlyByAdmin" ResourceKey="plPermissionsOnlyByAdmin" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkPermissionsOnlyByAdmin" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plHidePermissionsWhenNoPermissions" runat="server" ControlName="chkHidePermissionsWhenNoPermissions" ResourceKey="plHidePermissionsWhenNoPermissions" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkHidePermissionsWhenNoPermissions" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plMoveKeepOldPermissions" runat="server" ControlName="chkMoveKeepOldPermissions" ResourceKey="plMoveKeepOldPermissions" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkMoveKeepOldPermissions" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plAuditEmail" runat="server" ControlName="txtAuditEmail" ResourceKey="plAuditEmail" Suffix=":" /></td>
            <td><asp:TextBox ID="txtAuditEmail" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plNotificationsFromAddress" runat="server" ControlName="txtNotificationsFromAddress" ResourceKey="plNotificationsFromAddress" Suffix=":" /></td>
            <td><asp:TextBox ID="txtNotificationsFromAddress" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plDefaultPortalAlias" runat="server" ControlName="ddDefaultPortalAlias" ResourceKey="plDefaultPortalAlias" Suffix=":" /></td>
            <td><asp:DropDownList ID="ddDefaultPortalAlias" runat="server" DataTextField="HTTPAlias" DataValueField="HTTPAlias" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plDefaultDMX" runat="server" ControlName="ddDefaultDMX" ResourceKey="plDefaultDMX" Suffix=":" /></td>
            <td><asp:DropDownList ID="ddDefaultDMX" runat="server" DataTextField="ModuleTitle" DataValueField="ModuleID" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plRemarksAsHtml" runat="server" ControlName="chkRemarksAsHtml" ResourceKey="plRemarksAsHtml" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkRemarksAsHtml" runat="server" /></td>
        </tr>
        <tr id="trAllowAllFileTypes" runat="server">
            <td class="SubHead"><dnn:LabelControl ID="plAllowAllFileTypes" runat="server" ControlName="chkAllowAllFileTypes" ResourceKey="plAllowAllFileTypes" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkAllowAllFileTypes" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plShowEarlyFinish" runat="server" ControlName="chkShowEarlyFinish" ResourceKey="plShowEarlyFinish" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkShowEarlyFinish" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plIncludeAllUsersByDefault" runat="server" ControlName="chkIncludeAllUsersByDefault" ResourceKey="plIncludeAllUsersByDefault" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkIncludeAllUsersByDefault" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plQuickSearchTitleOnly" runat="server" ControlName="chkQuickSearchTitleOnly" ResourceKey="plQuickSearchTitleOnly" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkQuickSearchTitleOnly" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plAllowEmailMe" runat="server" ControlName="chkAllowEmailMe" ResourceKey="plAllowEmailMe" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkAllowEmailMe" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plUseGraveYard" runat="server" ControlName="chkUseGraveYard" ResourceKey="plUseGraveYard" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkUseGraveYard" runat="server" /></td>
        </tr>
        <tr id="trAllowAdminSyncFolder" runat="server">
            <td class="SubHead"><dnn:LabelControl ID="plAllowAdminSyncFolder" runat="server" ControlName="chkAllowAdminSyncFolder" ResourceKey="plAllowAdminSyncFolder" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkAllowAdminSyncFolder" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plUsePageGuide" runat="server" ControlName="chkUsePageGuide" ResourceKey="plUsePageGuide" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkUsePageGuide" runat="server" /></td>
        </tr>
</table>
<dnn:SectionHeadControl ID="dshPermissions" runat="server" Section="pnlPermissions" ResourceKey="dshPermissions" IncludeRule="true" IsExpanded="true" />
<div id="pnlPermissions" runat="server"><dmxsec:ApplicationPermissionsGrid ID="ctlPermissions" runat="server" /></div>
<dnn:SectionHeadControl ID="dshPermissionPermissions" runat="server" Section="pnlPermissionPermissions" ResourceKey="dshPermissionPermissions" IncludeRule="true" IsExpanded="true" />
<div id="pnlPermissionPermissions" runat="server"><dmxsec:PermissionPermissionsGrid ID="ctlPermissionPermissions" runat="server" /></div>
<dnn:SectionHeadControl ID="dshWebDAV" runat="server" Section="tblWebDAV" ResourceKey="dshWebDAV" IncludeRule="true" IsExpanded="true" />
<table id="tblWebDAV" runat="server" class="dmxForm">
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plEnableWebDAV" runat="server" ControlName="chkEnableWebDAV" ResourceKey="plEnableWebDAV" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkEnableWebDAV" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plWebDavHardDelete" runat="server" ControlName="chkWebDavHardDelete" ResourceKey="plWebDavHardDelete" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkWebDavHardDelete" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plWebDAVCookieTimeout" runat="server" ControlName="txtWebDAVCookieTimeout" ResourceKey="plWebDAVCookieTimeout" Suffix=":" /></td>
            <td><asp:TextBox ID="txtWebDAVCookieTimeout" runat="server" Width="60" /></td>
        </tr>
</table>
<dnn:SectionHeadControl ID="dshConfiguration" runat="server" Section="tblConfiguration" ResourceKey="dshConfiguration" IncludeRule="true" IsExpanded="true" />
<table id="tblConfiguration" runat="server" class="dmxForm">
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plDebug" runat="server" ControlName="chkDebug" ResourceKey="plDebug" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkDebug" runat="server" /></td>
        </tr>
</table>
<dnn:SectionHeadControl ID="dshThumbnails" runat="server" Section="tblThumbnails" ResourceKey="dshThumbnails" IncludeRule="true" IsExpanded="true" />
<table id="tblThumbnails" runat="server" class="dmxForm">
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plEnableThumbnails" runat="server" ControlName="chkThumbnails" ResourceKey="plEnableThumbnails" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkThumbnails" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plEnableCustomThumbnails" runat="server" ControlName="chkCustomThumbnails" ResourceKey="plEnableCustomThumbnails" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkCustomThumbnails" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plSecureThumbnails" runat="server" ControlName="chkSecureThumbnails" ResourceKey="plSecureThumbnails" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkSecureThumbnails" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plThumbnailSize" runat="server" ControlName="txtThumbnailWidth" ResourceKey="plThumbnailSize" Suffix=":" /></td>
            <td><asp:Label ID="lblWidth" runat="server" CssClass="Normal" resourcekey="lblWidth" /> <asp:TextBox ID="txtThumbnailWidth" runat="server" Width="50" /> <asp:CompareValidator ID="valThumbnailWidth" runat="server" ControlToValidate="txtThumbnailWidth" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" CssClass="NormalRed" resourcekey="valNumber" ErrorMessage="Enter a whole number." /> <asp:Label ID="lblHeight" runat="server" CssClass="Normal" resourcekey="lblHeight" /> <asp:TextBox ID="txtThumbnailHeight" runat="server" Width="50" /> <asp:CompareValidator ID="valThumbnailHeight" runat="server" ControlToValidate="txtThumbnailHeight" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" CssClass="NormalRed" resourcekey="valNumber" ErrorMessage="Enter a whole number." /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plThumbnailType" runat="server" ControlName="ddThumbnailType" ResourceKey="plThumbnailType" Suffix=":" /></td>
            <td><asp:DropDownList ID="ddThumbnailType" runat="server"><asp:ListItem Value="Shrink">Shrink</asp:ListItem><asp:ListItem Value="Crop">Crop</asp:ListItem><asp:ListItem Value="Fill">Fill</asp:ListItem></asp:DropDownList></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plThumbnailFormat" runat="server" ControlName="ddThumbnailFormat" ResourceKey="plThumbnailFormat" Suffix=":" /></td>
            <td><asp:DropDownList ID="ddThumbnailFormat" runat="server"><asp:ListItem Value="File.Jpg">JPG</asp:ListItem><asp:ListItem Value="File.Png">PNG</asp:ListItem><asp:ListItem Value="File.Gif">GIF</asp:ListItem></asp:DropDownList></td>
        </tr>
</table>
<dnn:SectionHeadControl ID="dshMailing" runat="server" Section="tblMailing" ResourceKey="dshMailing" IncludeRule="true" IsExpanded="true" />
<table id="tblMailing" runat="server" class="dmxForm">
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plEnableMailing" runat="server" ControlName="chkEnableMailing" ResourceKey="plEnableMailing" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkEnableMailing" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plMethods" runat="server" ResourceKey="plMethods" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkMailMethodAttachment" runat="server" resourcekey="chkMailMethodAttachment" /> <asp:CheckBox ID="chkMailMethodLink" runat="server" resourcekey="chkMailMethodLink" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plMailUseAdminSender" runat="server" ControlName="chkMailUseAdminSender" ResourceKey="plMailUseAdminSender" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkMailUseAdminSender" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plUserCanChangeAvailability" runat="server" ControlName="chkUserCanChangeAvailability" ResourceKey="plUserCanChangeAvailability" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkUserCanChangeAvailability" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plDuration" runat="server" ControlName="txtDuration" ResourceKey="plDuration" Suffix=":" /></td>
            <td><asp:TextBox ID="txtDuration" runat="server" Width="60" /> <asp:CompareValidator ID="valDuration" runat="server" ControlToValidate="txtDuration" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" CssClass="NormalRed" resourcekey="valNumber" ErrorMessage="Enter a whole number." /> <asp:RequiredFieldValidator ID="reqDuration" runat="server" ControlToValidate="txtDuration" Display="Dynamic" CssClass="NormalRed" resourcekey="valRequired" ErrorMessage="A value is required." /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plDurationMeasure" runat="server" ControlName="ddDurationMeasure" ResourceKey="plDurationMeasure" Suffix=":" /></td>
            <td><asp:DropDownList ID="ddDurationMeasure" runat="server"><asp:ListItem Value="d" resourcekey="Days">days</asp:ListItem><asp:ListItem Value="w" resourcekey="Weeks">weeks</asp:ListItem><asp:ListItem Value="m" resourcekey="Months">months</asp:ListItem><asp:ListItem Value="y" resourcekey="Years">years</asp:ListItem></asp:DropDownList></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plDownloads" runat="server" ControlName="txtDownloads" ResourceKey="plDownloads" Suffix=":" /></td>
            <td><asp:TextBox ID="txtDownloads" runat="server" Width="60" /> <asp:CompareValidator ID="valDownloads" runat="server" ControlToValidate="txtDownloads" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" CssClass="NormalRed" resourcekey="valNumber" ErrorMessage="Enter a whole number." /> <asp:RequiredFieldValidator ID="reqDownloads" runat="server" ControlToValidate="txtDownloads" Display="Dynamic" CssClass="NormalRed" resourcekey="valRequired" ErrorMessage="A value is required." /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plShowMailRecipients" runat="server" ResourceKey="plShowMailRecipients" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkShowUsers" runat="server" resourcekey="chkShowUsers" /> <asp:CheckBox ID="chkShowRoles" runat="server" resourcekey="chkShowRoles" /> <asp:CheckBox ID="chkShowFree" runat="server" resourcekey="chkShowFree" /></td>
        </tr>
</table>
<p>
    <asp:LinkButton ID="cmdUpdate" runat="server" CssClass="CommandButton" resourcekey="cmdUpdate" />&nbsp;
    <asp:HyperLink ID="cmdCancel" runat="server" CssClass="CommandButton" resourcekey="cmdCancel" />
</p>
