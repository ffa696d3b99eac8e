<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Admin.SubscriptionMgr" %>
<table class="dmxForm" width="100%">
    <tr>
        <td class="NormalBold"><asp:Label ID="lblCategory" runat="server" resourcekey="lblCategory" /></td>
        <td class="NormalBold"><asp:Label ID="lblEvents" runat="server" resourcekey="lblEvents" /></td>
        <td class="NormalBold"><asp:Label ID="lblNotify" runat="server" resourcekey="lblNotify" /></td>
    </tr>
    <tr valign="top">
        <td class="SubHead"><asp:Label ID="lblOwner" runat="server" resourcekey="lblOwner" /></td>
        <td class="Normal"><asp:PlaceHolder ID="plhOwner" runat="server" /></td>
        <td>
            <asp:DataGrid ID="dgOwner" runat="server" AutoGenerateColumns="false" CssClass="dmxGrid" GridLines="None" ShowHeader="false">
                <ItemStyle CssClass="Normal" />
                <Columns>
                    <asp:BoundColumn DataField="DisplayName" HeaderText="DisplayName" />
                    <asp:BoundColumn DataField="Email" HeaderText="Email" />
                </Columns>
            </asp:DataGrid>
            <asp:Label ID="lblNoOwner" runat="server" CssClass="Normal" resourcekey="lblNoOne" />
        </td>
    </tr>
    <tr valign="top">
        <td class="SubHead"><asp:Label ID="lblApprovers" runat="server" resourcekey="lblApprovers" /></td>
        <td class="Normal"><asp:PlaceHolder ID="plhApprovers" runat="server" /></td>
        <td>
            <asp:DataGrid ID="dgApprovers" runat="server" AutoGenerateColumns="false" CssClass="dmxGrid" GridLines="None" ShowHeader="false">
                <ItemStyle CssClass="Normal" />
                <Columns>
                    <asp:BoundColumn DataField="DisplayName" HeaderText="DisplayName" />
                    <asp:BoundColumn DataField="Email" HeaderText="Email" />
                </Columns>
            </asp:DataGrid>
            <asp:Label ID="lblNoApprovers" runat="server" CssClass="Normal" resourcekey="lblNoOne" />
        </td>
    </tr>
    <tr valign="top">
        <td class="SubHead"><asp:Label ID="lblEditors" runat="server" resourcekey="lblEditors" /></td>
        <td class="Normal"><asp:PlaceHolder ID="plhEditors" runat="server" /></td>
        <td>
            <asp:DataGrid ID="dgEditors" runat="server" AutoGenerateColumns="false" CssClass="dmxGrid" GridLines="None" ShowHeader="false">
                <ItemStyle CssClass="Normal" />
                <Columns>
                    <asp:BoundColumn DataField="DisplayName" HeaderText="DisplayName" />
                    <asp:BoundColumn DataField="Email" HeaderText="Email" />
                </Columns>
            </asp:DataGrid>
            <asp:Label ID="lblNoEditors" runat="server" CssClass="Normal" resourcekey="lblNoOne" />
        </td>
    </tr>
    <tr valign="top">
        <td class="SubHead"><asp:Label ID="lblSubscribers" runat="server" resourcekey="lblSubscribers" /></td>
        <td class="Normal"><asp:PlaceHolder ID="plhSubscribers" runat="server" /></td>
        <td>
            <asp:DataGrid ID="dgSubscribers" runat="server" AutoGenerateColumns="false" CssClass="dmxGrid" GridLines="None" DataKeyField="Key">
                <HeaderStyle CssClass="NormalBold" />
                <ItemStyle CssClass="Normal" />
                <Columns>
                    <asp:BoundColumn DataField="DisplayName" HeaderText="DisplayName" />
                    <asp:BoundColumn DataField="Email" HeaderText="Email" />
                    <asp:BoundColumn DataField="Subscribed" HeaderText="Subscribed" />
                    <asp:BoundColumn DataField="LastAccess" HeaderText="LastAccess" />
                    <asp:ButtonColumn CommandName="Delete" Text="Delete" ButtonType="LinkButton" />
                </Columns>
            </asp:DataGrid>
            <asp:Label ID="lblNoSubscribers" runat="server" CssClass="Normal" resourcekey="lblNoOne" />
            <p>
                <asp:Label ID="lblAddSubscriber" runat="server" CssClass="SubHead" resourcekey="lblAddSubscriber" />
                <asp:TextBox ID="txtAddSubscriber" runat="server" Width="200" />
                <asp:Button ID="cmdAddSubscriber" runat="server" resourcekey="cmdAddSubscriber" />
            </p>
        </td>
    </tr>
</table>
<p><asp:HyperLink ID="cmdReturn" runat="server" CssClass="CommandButton" resourcekey="cmdReturn" /></p>
