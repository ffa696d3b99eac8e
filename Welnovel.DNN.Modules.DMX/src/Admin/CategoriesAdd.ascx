<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Admin.CategoriesAdd" %>
<table class="dmxForm">
    <tr>
        <td class="SubHead"><asp:Label ID="lblParent" runat="server" resourcekey="lblParent" Text="Add under" />:</td>
        <td><asp:DropDownList ID="ddParent" runat="server" /></td>
    </tr>
    <tr>
        <td class="SubHead"><asp:Label ID="lblNames" runat="server" resourcekey="lblNames" Text="New categories (one a line)" />:</td>
        <td><asp:TextBox ID="txtNames" runat="server" TextMode="MultiLine" Rows="10" Width="300" /></td>
    </tr>
</table>
<p>
    <asp:LinkButton ID="cmdAdd" runat="server" CssClass="CommandButton" resourcekey="cmdAdd" Text="Add" />&nbsp;
    <asp:LinkButton ID="cmdReturn" runat="server" CssClass="CommandButton" resourcekey="cmdReturn" Text="Return" CausesValidation="false" />
</p>
