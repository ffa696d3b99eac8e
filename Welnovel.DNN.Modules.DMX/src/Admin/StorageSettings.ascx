<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Admin.StorageSettings" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<p><asp:Label ID="lblNotePortal" runat="server" CssClass="Normal" resourcekey="lblNotePortal" /></p>
<table class="dmxForm">
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plStorageProvider" runat="server" ControlName="ddStorageProvider" ResourceKey="plStorageProvider" Suffix=":" /></td>
        <td><asp:DropDownList ID="ddStorageProvider" runat="server" AutoPostBack="true" DataTextField="FriendlyName" DataValueField="ProviderName" /></td>
    </tr>
</table>
<asp:PlaceHolder ID="plhSettings" runat="server" />
<p>
    <asp:LinkButton ID="cmdUpdate" runat="server" CssClass="CommandButton" resourcekey="cmdUpdate" />&nbsp;
    <asp:HyperLink ID="cmdCancel" runat="server" CssClass="CommandButton" resourcekey="cmdCancel" />
</p>
