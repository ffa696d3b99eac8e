<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Controls.Details" %>
<%@ Register TagPrefix="dmx" Namespace="Welnovel.DNN.Modules.DMX.UI.WebControls" Assembly="Welnovel.DNN.Modules.DMX" %>
<%@ Register TagPrefix="dmxc" Namespace="Welnovel.DNN.Modules.DMX.Controls" Assembly="Welnovel.DNN.Modules.DMX" %>
<table class="dmxDetails">
<asp:Repeater ID="rpAttributes" runat="server">
    <ItemTemplate>
        <tr>
            <td class="SubHead"><%# Eval("Attribute.AttributeName") %>:</td>
            <td class="Normal"><%# Eval("Value") %></td>
        </tr>
    </ItemTemplate>
</asp:Repeater>
</table>
<dmx:DMXPanel ID="pnlSyncFolder" runat="server" Visible="false" />
<dmx:DMXPanel ID="pnlPermissions" runat="server" Visible="false" />
<dmxc:VersionList ID="ctlVersions" runat="server" />
<dmx:DMXPanel ID="pnlLog" runat="server">
    <dmxc:EntryLog ID="ctlLog" runat="server" />
</dmx:DMXPanel>
