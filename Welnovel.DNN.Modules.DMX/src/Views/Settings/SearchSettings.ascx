<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Views.SearchSettings" %>
<table class="dmxForm">
    <tr>
        <td class="SubHead"><asp:Label ID="lblScreenMode" runat="server" resourcekey="lblScreenMode" Text="Search forms" />:</td>
        <td><asp:DropDownList ID="ddScreenMode" runat="server">
            <asp:ListItem Value="0" resourcekey="ScreenMode0">results only</asp:ListItem>
            <asp:ListItem Value="1" resourcekey="ScreenMode1">advanced search</asp:ListItem>
            <asp:ListItem Value="2" resourcekey="ScreenMode2">quick search</asp:ListItem>
            <asp:ListItem Value="3" resourcekey="ScreenMode3">quick and advanced search</asp:ListItem>
        </asp:DropDownList></td>
    </tr>
    <tr>
        <td class="SubHead"><asp:Label ID="lblShowResults" runat="server" resourcekey="lblShowResults" Text="Show the results" />:</td>
        <td><asp:CheckBox ID="chkShowResults" runat="server" /></td>
    </tr>
    <tr>
        <td class="SubHead"><asp:Label ID="lblShowCategoryTree" runat="server" resourcekey="lblShowCategoryTree" Text="Show the category tree" />:</td>
        <td><asp:CheckBox ID="chkShowCategoryTree" runat="server" /></td>
    </tr>
    <tr>
        <td class="SubHead"><asp:Label ID="lblAutoReset" runat="server" resourcekey="lblAutoReset" Text="Start with an empty search" />:</td>
        <td><asp:CheckBox ID="chkAutoReset" runat="server" /></td>
    </tr>
    <tr>
        <td class="SubHead"><asp:Label ID="lblPageSize" runat="server" resourcekey="lblPageSize" Text="Results per page (0: all)" />:</td>
        <td><asp:TextBox ID="txtPageSize" runat="server" Width="60" />
            <asp:CompareValidator ID="valPageSize" runat="server" ControlToValidate="txtPageSize" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" CssClass="NormalRed" resourcekey="valPageSize" ErrorMessage="Enter a whole number." /></td>
    </tr>
    <tr>
        <td class="SubHead"><asp:Label ID="lblRedirectTab" runat="server" resourcekey="lblRedirectTab" Text="Page of the result links (tab id, -1: the module's page)" />:</td>
        <td><asp:TextBox ID="txtRedirectTab" runat="server" Width="60" />
            <asp:CompareValidator ID="valRedirectTab" runat="server" ControlToValidate="txtRedirectTab" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" CssClass="NormalRed" resourcekey="valPageSize" ErrorMessage="Enter a whole number." /></td>
    </tr>
    <tr>
        <td class="SubHead"><asp:Label ID="lblImmediateRedirectTab" runat="server" resourcekey="lblImmediateRedirectTab" Text="Show the results on page (tab id, -1: here)" />:</td>
        <td><asp:TextBox ID="txtImmediateRedirectTab" runat="server" Width="60" />
            <asp:CompareValidator ID="valImmediateRedirectTab" runat="server" ControlToValidate="txtImmediateRedirectTab" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" CssClass="NormalRed" resourcekey="valPageSize" ErrorMessage="Enter a whole number." /></td>
    </tr>
</table>
