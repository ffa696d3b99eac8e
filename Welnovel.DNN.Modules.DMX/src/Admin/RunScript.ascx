<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Controls.Admin.RunScript" %>
<asp:Repeater ID="rpScripts" runat="server">
    <HeaderTemplate><table class="dmxGrid"></HeaderTemplate>
    <ItemTemplate>
        <tr valign="top">
            <td><a class="CommandButton" target="_blank" href="<%# ResolveUrl("~/DesktopModules/Welnovel/DMX/Admin/RunScriptExecute.aspx") %>?PortalId=<%# PortalId %>&amp;TabId=<%# TabId %>&amp;ModuleId=<%# ModuleId %>&amp;Script=<%# Server.UrlEncode(((Welnovel.DNN.Modules.DMX.Controls.Admin.RunScript.Script)Container.DataItem).Key) %>"><%# Server.HtmlEncode(((Welnovel.DNN.Modules.DMX.Controls.Admin.RunScript.Script)Container.DataItem).Title) %></a></td>
            <td class="Normal"><%# Server.HtmlEncode(((Welnovel.DNN.Modules.DMX.Controls.Admin.RunScript.Script)Container.DataItem).Description) %></td>
        </tr>
    </ItemTemplate>
    <FooterTemplate></table></FooterTemplate>
</asp:Repeater>
<p><asp:LinkButton ID="cmdCancel" runat="server" CssClass="CommandButton" resourcekey="cmdCancel" CausesValidation="false" /></p>
