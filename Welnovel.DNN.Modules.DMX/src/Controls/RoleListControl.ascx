<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.UI.WebControls.RoleListControl" %>
<table cellpadding="2" cellspacing="0" class="dmxRoleList">
    <tr>
        <td><asp:Label ID="Label1" runat="server" CssClass="NormalBold" Text="Available" /><br /><asp:ListBox ID="lstAvailable" runat="server" SelectionMode="Multiple" Rows="8" Width="180" /></td>
        <td align="center" valign="middle">
            <asp:LinkButton ID="cmdAdd" runat="server" CssClass="CommandButton" Text="&gt;" CausesValidation="false" /><br />
            <asp:LinkButton ID="cmdAddAll" runat="server" CssClass="CommandButton" Text="&gt;&gt;" CausesValidation="false" /><br />
            <asp:LinkButton ID="cmdRemove" runat="server" CssClass="CommandButton" Text="&lt;" CausesValidation="false" /><br />
            <asp:LinkButton ID="cmdRemoveAll" runat="server" CssClass="CommandButton" Text="&lt;&lt;" CausesValidation="false" />
        </td>
        <td><span class="NormalBold">Assigned</span><br /><asp:ListBox ID="lstAssigned" runat="server" SelectionMode="Multiple" Rows="8" Width="180" /></td>
    </tr>
</table>
