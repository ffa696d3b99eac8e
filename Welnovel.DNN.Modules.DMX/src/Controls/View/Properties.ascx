<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Controls.Properties" %>
<table class="dmxDetails">
<asp:Repeater ID="rpProperties" runat="server">
    <ItemTemplate>
        <tr>
            <td class="SubHead"><%# Eval("Key") %>:</td>
            <td class="Normal"><%# Eval("Value") %></td>
        </tr>
    </ItemTemplate>
</asp:Repeater>
</table>
