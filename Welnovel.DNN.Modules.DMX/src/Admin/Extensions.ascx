<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Admin.Extensions" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="dmx" TagName="RoleList" Src="~/DesktopModules/Welnovel/DMX/Controls/RoleListControl.ascx" %>
<p><asp:HyperLink ID="cmdBackTop" runat="server" CssClass="CommandButton" resourcekey="cmdBack" /></p>
<asp:Panel ID="pnlList" runat="server">
    <asp:DataGrid ID="dgExtensions" runat="server" AutoGenerateColumns="false" CssClass="dmxGrid" GridLines="None" CellPadding="2" Width="100%">
        <HeaderStyle CssClass="NormalBold" />
        <ItemStyle CssClass="Normal" />
        <Columns>
            <asp:TemplateColumn>
                <ItemTemplate>
                    <asp:LinkButton ID="cmdEdit" runat="server" CommandName="Edit" CommandArgument='<%# Eval("Addon") + ":" + Eval("ExtensionKey") %>' resourcekey="cmdEdit" CausesValidation="false" />
                </ItemTemplate>
            </asp:TemplateColumn>
            <asp:BoundColumn DataField="Addon" HeaderText="Addon" />
            <asp:BoundColumn DataField="ExtensionKey" HeaderText="Key" />
            <asp:BoundColumn DataField="ControlToLoad" HeaderText="Control" />
            <asp:BoundColumn DataField="EntryTypes" HeaderText="Applies to" />
        </Columns>
    </asp:DataGrid>
    <p><asp:LinkButton ID="cmdAdd" runat="server" CssClass="CommandButton" resourcekey="cmdAdd" /></p>
</asp:Panel>
<asp:Panel ID="pnlEdit" runat="server" Visible="false">
    <input type="hidden" id="hidId" runat="server" />
    <table class="dmxForm">
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plResourceFile" runat="server" ControlName="txtResourceFile" ResourceKey="plResourceFile" Suffix=":" /></td>
            <td><asp:TextBox ID="txtResourceFile" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plKey" runat="server" ControlName="txtExtensionKey" ResourceKey="plKey" Suffix=":" /></td>
            <td><asp:TextBox ID="txtExtensionKey" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plAppliesTo" runat="server" ControlName="txtEntryTypes" ResourceKey="plAppliesTo" Suffix=":" /></td>
            <td><asp:TextBox ID="txtEntryTypes" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plControl" runat="server" ControlName="ddControls" ResourceKey="plControl" Suffix=":" /></td>
            <td><asp:DropDownList ID="ddControls" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plCustom" runat="server" ControlName="txtCustom" ResourceKey="plCustom" Suffix=":" /></td>
            <td><asp:TextBox ID="txtCustom" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plDownloadUrl" runat="server" ControlName="txtDownloadUrl" ResourceKey="plDownloadUrl" Suffix=":" /></td>
            <td><asp:TextBox ID="txtDownloadUrl" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plRolesExecute" runat="server" ControlName="ctlAuthRoles" ResourceKey="plRolesExecute" Suffix=":" /></td>
            <td><dmx:RoleList ID="ctlAuthRoles" runat="server" /></td>
        </tr>
    </table>
    <p>
        <asp:LinkButton ID="cmdUpdate" runat="server" CssClass="CommandButton" resourcekey="cmdUpdate" />&nbsp;
        <asp:LinkButton ID="cmdDelete" runat="server" CssClass="CommandButton" resourcekey="cmdDelete" CausesValidation="false" />&nbsp;
        <asp:LinkButton ID="cmdCancel" runat="server" CssClass="CommandButton" resourcekey="cmdCancel" CausesValidation="false" />
    </p>
</asp:Panel>
<p><asp:HyperLink ID="cmdBackBottom" runat="server" CssClass="CommandButton" resourcekey="cmdBack" /></p>
