<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Services.Search.IndexingServiceSearchProvider.Settings" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<p><asp:Label ID="lblHelp" runat="server" CssClass="Normal" resourcekey="lblHelp" /></p>
<table class="dmxForm">
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plIndexCatalog" runat="server" ControlName="txtIndexCatalog" ResourceKey="plIndexCatalog" Suffix=":" /></td>
            <td><asp:TextBox ID="txtIndexCatalog" runat="server" Width="200" /> <asp:LinkButton ID="cmdLinkServer" runat="server" CssClass="CommandButton" resourcekey="cmdLinkServer" /> <asp:LinkButton ID="cmdDropServer" runat="server" CssClass="CommandButton" resourcekey="cmdDropServer" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plLocalFilePath" runat="server" ControlName="txtLocalFilePath" ResourceKey="plLocalFilePath" Suffix=":" /></td>
            <td><asp:TextBox ID="txtLocalFilePath" runat="server" Width="300" /></td>
        </tr>
</table>
<p><asp:Label ID="lblError" runat="server" CssClass="NormalRed" /></p>
