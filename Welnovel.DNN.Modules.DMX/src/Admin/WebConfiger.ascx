<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Admin.WebConfig" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<p><asp:Label ID="lblNoteHost" runat="server" CssClass="Normal" resourcekey="lblNoteHost" /></p>
<table class="dmxForm">
    <tr>
        <td class="NormalBold"><asp:Label ID="lblAspect" runat="server" resourcekey="lblAspect" /></td>
        <td class="NormalBold"><dnn:LabelControl ID="plIIS6" runat="server" ResourceKey="plIIS6" /></td>
        <td class="NormalBold"><dnn:LabelControl ID="plIIS7" runat="server" ResourceKey="plIIS7" /></td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plWebDAV" runat="server" ResourceKey="plWebDAV" Suffix=":" /></td>
        <td class="Normal"><%= GetStatusString("WebDAV", 6) %> <asp:Button ID="cmdToggleWebDAVIIS6" runat="server" resourcekey="cmdToggle" CausesValidation="false" /></td>
        <td class="Normal"><%= GetStatusString("WebDAV", 7) %> <asp:Button ID="cmdToggleWebDAVIIS7" runat="server" resourcekey="cmdToggle" CausesValidation="false" /></td>
    </tr>
    <tr>
        <td colspan="3"><asp:Label ID="lblNoWebDAV" runat="server" CssClass="NormalRed" resourcekey="lblNoWebDAV" Visible="false" /></td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plTelerik" runat="server" ResourceKey="plTelerik" Suffix=":" /></td>
        <td><asp:Button ID="cmdToggleTelerikIIS6" runat="server" resourcekey="cmdToggle" CausesValidation="false" Enabled="false" /></td>
        <td><asp:Button ID="cmdToggleTelerikIIS7" runat="server" resourcekey="cmdToggle" CausesValidation="false" Enabled="false" /></td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plCA" runat="server" ResourceKey="plCA" Suffix=":" /></td>
        <td class="Normal"><%= GetStatusString("CA", 6) %> <asp:Button ID="cmdToggleCAIIS6" runat="server" resourcekey="cmdToggle" CausesValidation="false" /></td>
        <td class="Normal"><%= GetStatusString("CA", 7) %> <asp:Button ID="cmdToggleCAIIS7" runat="server" resourcekey="cmdToggle" CausesValidation="false" /></td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plMaxUpload" runat="server" ResourceKey="plMaxUpload" Suffix=":" /></td>
        <td>
            <asp:TextBox ID="txtMaxUploadIIS6" runat="server" Width="60" />
            <asp:CompareValidator ID="Comparevalidator1" runat="server" ControlToValidate="txtMaxUploadIIS6" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" CssClass="NormalRed" resourcekey="valNumber" ErrorMessage="Enter a whole number." />
        </td>
        <td>
            <asp:TextBox ID="txtMaxUploadIIS7" runat="server" Width="60" />
            <asp:CompareValidator ID="Comparevalidator2" runat="server" ControlToValidate="txtMaxUploadIIS7" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" CssClass="NormalRed" resourcekey="valNumber" ErrorMessage="Enter a whole number." />
        </td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plExecutionTimeout" runat="server" ControlName="txtExecutionTimeout" ResourceKey="plExecutionTimeout" Suffix=":" /></td>
        <td colspan="2">
            <asp:TextBox ID="txtExecutionTimeout" runat="server" Width="60" />
            <asp:CompareValidator ID="valcompVersions" runat="server" ControlToValidate="txtExecutionTimeout" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" CssClass="NormalRed" resourcekey="valNumber" ErrorMessage="Enter a whole number." />
        </td>
    </tr>
</table>
<p>
    <asp:LinkButton ID="cmdUpdate" runat="server" CssClass="CommandButton" resourcekey="cmdUpdate" />&nbsp;
    <asp:HyperLink ID="cmdCancel" runat="server" CssClass="CommandButton" resourcekey="cmdCancel" />
</p>
