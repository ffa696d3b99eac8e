<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Admin.ViewTemplateEdit" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<table id="tblSelect" runat="server" class="dmxForm">
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plTemplates" runat="server" ControlName="ddTemplates" ResourceKey="plTemplates" Suffix=":" /></td>
        <td>
            <asp:DropDownList ID="ddTemplates" runat="server" AutoPostBack="true" />
            <asp:LinkButton ID="cmdDownload" runat="server" CssClass="CommandButton" resourcekey="cmdDownload" />
            <asp:LinkButton ID="cmdEdit" runat="server" CssClass="CommandButton" resourcekey="cmdEdit" />
            <asp:LinkButton ID="cmdDelete" runat="server" CssClass="CommandButton" resourcekey="cmdDelete" />
        </td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plCopy" runat="server" ControlName="txtCopy" ResourceKey="plCopy" Suffix=":" /></td>
        <td><asp:TextBox ID="txtCopy" runat="server" Width="200" />&nbsp;<asp:LinkButton ID="cmdCopy" runat="server" CssClass="CommandButton" resourcekey="cmdCopy" /></td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plUpload" runat="server" ControlName="ctlUpload" ResourceKey="plUpload" Suffix=":" /></td>
        <td>
            <asp:FileUpload ID="ctlUpload" runat="server" />
            <asp:TextBox ID="txtUpload" runat="server" Width="200" />
            <asp:LinkButton ID="cmdUpload" runat="server" CssClass="CommandButton" resourcekey="cmdUpload" />
        </td>
    </tr>
</table>
<table id="tblEdit" runat="server" class="dmxForm" width="100%">
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plFile" runat="server" ControlName="ddFile" ResourceKey="plFile" Suffix=":" /></td>
        <td><asp:DropDownList ID="ddFile" runat="server" /></td>
    </tr>
    <tr valign="top">
        <td class="SubHead"><dnn:LabelControl ID="plContent" runat="server" ControlName="txtContent" ResourceKey="plContent" Suffix=":" /></td>
        <td>
            <ComponentArt:CallBack ID="ContentCallBack" runat="server">
                <asp:TextBox ID="txtContent" runat="server" TextMode="MultiLine" Rows="25" Width="100%" />
            </ComponentArt:CallBack>
            <a href="javascript:saveTemplate()" class="CommandButton"><%= LocalizeString("cmdSave") %></a>
        </td>
    </tr>
</table>
<p><asp:Label ID="lblError" runat="server" CssClass="NormalRed" /></p>
<p><asp:LinkButton ID="cmdReturn" runat="server" CssClass="CommandButton" resourcekey="cmdReturn" CausesValidation="false" /></p>
<ComponentArt:CallBack ID="SaveCallBack" runat="server" />
<script type="text/javascript">
    var dmxTemplateSelect = '<%= ddTemplates.ClientID %>';
    var dmxTemplateFile = '<%= ddFile.ClientID %>';
    var dmxTemplateContentCallBack = '<%= ContentCallBack.ClientID %>';
    var dmxTemplateSaveCallBack = '<%= SaveCallBack.ClientID %>';
    var dmxTemplateContent = '<%= txtContent.ClientID %>';
    var dmxTemplateSaveQuestion = '<%= DotNetNuke.Services.Localization.Localization.GetString("SaveChanges.Confirm", LocalResourceFile).Replace("\'", "\\\'") %>';
</script>
