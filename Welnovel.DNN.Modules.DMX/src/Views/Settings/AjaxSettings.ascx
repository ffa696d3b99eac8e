<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Views.AjaxSettings" %>
<table class="dmxForm">
    <tr>
        <td class="SubHead"><asp:Label ID="lblShowCollections" runat="server" resourcekey="lblShowCollections" Text="Show the folders" />:</td>
        <td><asp:CheckBox ID="chkShowCollections" runat="server" /></td>
    </tr>
    <tr>
        <td class="SubHead"><asp:Label ID="lblShowCategories" runat="server" resourcekey="lblShowCategories" Text="Show the categories" />:</td>
        <td><asp:CheckBox ID="chkShowCategories" runat="server" /></td>
    </tr>
    <tr>
        <td class="SubHead"><asp:Label ID="lblShowSearch" runat="server" resourcekey="lblShowSearch" Text="Show the search results" />:</td>
        <td><asp:CheckBox ID="chkShowSearch" runat="server" /></td>
    </tr>
    <tr>
        <td class="SubHead"><asp:Label ID="lblMenu" runat="server" resourcekey="lblMenu" Text="Menu" />:</td>
        <td><asp:DropDownList ID="ddMenu" runat="server" /></td>
    </tr>
    <tr>
        <td class="SubHead"><asp:Label ID="lblAdminMenu" runat="server" resourcekey="lblAdminMenu" Text="Administration menu" />:</td>
        <td><asp:DropDownList ID="ddAdminMenu" runat="server" /></td>
    </tr>
</table>
