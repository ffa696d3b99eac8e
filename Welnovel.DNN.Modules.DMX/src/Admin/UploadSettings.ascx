<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Admin.UploadSettings" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<p><asp:Label ID="lblNotePortal" runat="server" CssClass="Normal" resourcekey="lblNotePortal" /></p>
<table class="dmxForm">
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plUploadProvider" runat="server" ControlName="ddUploadProvider" ResourceKey="plUploadProvider" Suffix=":" /></td>
        <td><asp:DropDownList ID="ddUploadProvider" runat="server" AutoPostBack="true" DataTextField="FriendlyName" DataValueField="ProviderName" /></td>
    </tr>
</table>
<asp:PlaceHolder ID="plhSettings" runat="server" />
<p>
    <asp:LinkButton ID="cmdUpdate" runat="server" CssClass="CommandButton" resourcekey="cmdUpdate" />&nbsp;
    <asp:HyperLink ID="cmdCancel" runat="server" CssClass="CommandButton" resourcekey="cmdCancel" />
</p>
