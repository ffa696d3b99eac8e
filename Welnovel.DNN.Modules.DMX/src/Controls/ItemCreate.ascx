<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Controls.ItemCreate" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<%@ Register TagPrefix="dmxc" Namespace="Welnovel.DNN.Modules.DMX.Controls" Assembly="Welnovel.DNN.Modules.DMX" %>
<ComponentArt:TabStrip ID="tsUpload" runat="server" MultiPageId="mpUpload">
    <ComponentArt:TabStripTab ID="File" runat="server" Value="File" PageViewId="pgFile" />
    <ComponentArt:TabStripTab ID="Collection" runat="server" Value="Collection" PageViewId="pgCollection" />
    <ComponentArt:TabStripTab ID="Hyperlink" runat="server" Value="Hyperlink" PageViewId="pgHyperlink" />
</ComponentArt:TabStrip>
<ComponentArt:MultiPage ID="mpUpload" runat="server" CssClass="DMX_MultiPage">
    <ComponentArt:PageView ID="pgFile" runat="server">
        <div id="divUpload" runat="server" class="dmxUpload"></div>
        <asp:Label ID="lblFileUploaded" runat="server" CssClass="Normal" />
        <asp:LinkButton ID="cmdRemoveUploadedFile" runat="server" CssClass="CommandButton" resourcekey="cmdRemoveUploadedFile" Visible="false" CausesValidation="false" />
    </ComponentArt:PageView>
    <ComponentArt:PageView ID="pgCollection" runat="server">
        <p class="Normal"><%= LocalizeString("lblCollection") %></p>
    </ComponentArt:PageView>
    <ComponentArt:PageView ID="pgHyperlink" runat="server">
        <dmxc:Url ID="ctlURL" runat="server" />
    </ComponentArt:PageView>
</ComponentArt:MultiPage>
