<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Controls.Admin.Notifications" %>
<asp:DataList ID="dlLogtypes" runat="server" CssClass="dmxGrid" Width="100%">
    <HeaderTemplate>
        <table class="dmxForm">
            <tr class="NormalBold">
                <td><%# LocalizeString("hdrEvent") %></td>
                <td><%# LocalizeString("hdrSelf") %></td>
                <td><%# LocalizeString("hdrOwner") %></td>
                <td><%# LocalizeString("hdrEditors") %></td>
                <td><%# LocalizeString("hdrApprovers") %></td>
                <td><%# LocalizeString("hdrSubscribers") %></td>
                <td><%# LocalizeString("hdrAudit") %></td>
                <td><%# LocalizeString("hdrAttachFile") %></td>
                <td><%# LocalizeString("hdrCustomSend") %></td>
                <td><%# LocalizeString("hdrResourceFile") %></td>
            </tr>
        </table>
    </HeaderTemplate>
    <ItemTemplate>
        <table class="dmxForm">
            <tr>
                <td class="SubHead"><asp:Label ID="lblKey" runat="server" Text='<%# Eval("LogTypeKey") %>' /></td>
                <td><asp:TextBox ID="txtNotifySelf" runat="server" Width="90" Text='<%# Eval("NotifySelf") %>' /></td>
                <td><asp:TextBox ID="txtNotifyOwner" runat="server" Width="90" Text='<%# Eval("NotifyOwner") %>' /></td>
                <td><asp:TextBox ID="txtNotifyEditors" runat="server" Width="90" Text='<%# Eval("NotifyEditors") %>' /></td>
                <td><asp:TextBox ID="txtNotifyApprovers" runat="server" Width="90" Text='<%# Eval("NotifyApprovers") %>' /></td>
                <td><asp:TextBox ID="txtNotifySubscribers" runat="server" Width="90" Text='<%# Eval("NotifySubscribers") %>' /></td>
                <td><asp:CheckBox ID="chkNotifyAudit" runat="server" Checked='<%# Eval("NotifyAudit") %>' /></td>
                <td><asp:CheckBox ID="chkAttachFile" runat="server" Checked='<%# Eval("AttachFile") %>' /></td>
                <td><asp:CheckBox ID="chkCustomSend" runat="server" Checked='<%# Eval("CustomSend") %>' /></td>
                <td><asp:TextBox ID="txtResourceFile" runat="server" Width="200" Text='<%# Eval("ResourceFile") %>' /></td>
            </tr>
        </table>
    </ItemTemplate>
</asp:DataList>
<p>
    <asp:LinkButton ID="cmdUpdate" runat="server" CssClass="CommandButton" resourcekey="cmdUpdate" />&nbsp;
    <asp:LinkButton ID="cmdCancel" runat="server" CssClass="CommandButton" resourcekey="cmdCancel" CausesValidation="false" />
</p>
