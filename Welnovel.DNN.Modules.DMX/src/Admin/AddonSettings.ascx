<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Admin.AddonSettings" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<ComponentArt:TabStrip ID="tsSettings" runat="server" MultiPageId="SettingsPages" />
<ComponentArt:MultiPage ID="SettingsPages" runat="server" CssClass="DMX_MultiPage" />
<p><asp:Label ID="lblNoAddons" runat="server" CssClass="Normal" /></p>
<p>
    <asp:LinkButton ID="cmdUpdateOptions" runat="server" CssClass="CommandButton" resourcekey="cmdUpdate" />&nbsp;
    <asp:LinkButton ID="cmdCancelOptions" runat="server" CssClass="CommandButton" resourcekey="cmdCancel" CausesValidation="false" />
</p>
