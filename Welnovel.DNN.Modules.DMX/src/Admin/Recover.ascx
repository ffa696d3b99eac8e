<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Admin.Recover" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<p class="Normal"><%= LocalizeString("lblHelp") %></p>
<ComponentArt:TreeView ID="tvDocuments" runat="server" CssClass="TreeView" ImagesBaseUrl="~/DesktopModules/Welnovel/DMX/images/16/" Width="100%" Height="400" ClientEvents-OnNodeCheckChange="dmxRecoverCheck" />
<p>
    <asp:LinkButton ID="cmdImport" runat="server" CssClass="CommandButton" resourcekey="cmdRecover" />&nbsp;
    <asp:LinkButton ID="cmdCancel" runat="server" CssClass="CommandButton" resourcekey="cmdCancel" CausesValidation="false" />
</p>
