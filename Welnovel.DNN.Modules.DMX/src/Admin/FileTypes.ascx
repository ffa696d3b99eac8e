<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Admin.FileTypes" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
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
            <asp:BoundColumn DataField="ExtensionKey" HeaderText="ExtensionKey" />
            <asp:BoundColumn DataField="Custom" HeaderText="Extensions" />
            <asp:BoundColumn DataField="MimeType" HeaderText="MimeType" />
            <asp:BoundColumn DataField="ControlToLoad" HeaderText="ControlToLoad" />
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
            <td class="SubHead"><dnn:LabelControl ID="plBaseType" runat="server" ControlName="ddTypes" ResourceKey="plBaseType" Suffix=":" /></td>
            <td><asp:DropDownList ID="ddTypes" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plSpecificType" runat="server" ControlName="txtType" ResourceKey="plSpecificType" Suffix=":" /></td>
            <td><asp:TextBox ID="txtType" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plExtension" runat="server" ControlName="txtExtensions" ResourceKey="plExtension" Suffix=":" /></td>
            <td><asp:TextBox ID="txtExtensions" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plMimeType" runat="server" ControlName="txtMimeType" ResourceKey="plMimeType" Suffix=":" /></td>
            <td><asp:TextBox ID="txtMimeType" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plDefaultAction" runat="server" ControlName="optView" ResourceKey="plDefaultAction" Suffix=":" /></td>
            <td>
                <asp:RadioButton ID="optView" runat="server" GroupName="DefaultAction" resourcekey="optView" />
                <asp:RadioButton ID="optDownload" runat="server" GroupName="DefaultAction" resourcekey="optDownload" />
            </td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plIcon16" runat="server" ControlName="txtIcon16" ResourceKey="plIcon16" Suffix=":" /></td>
            <td><asp:TextBox ID="txtIcon16" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plIcon32" runat="server" ControlName="txtIcon32" ResourceKey="plIcon32" Suffix=":" /></td>
            <td><asp:TextBox ID="txtIcon32" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plControl" runat="server" ControlName="ddControls" ResourceKey="plControl" Suffix=":" /></td>
            <td><asp:DropDownList ID="ddControls" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plDownloadUrl" runat="server" ControlName="txtDownloadUrl" ResourceKey="plDownloadUrl" Suffix=":" /></td>
            <td><asp:TextBox ID="txtDownloadUrl" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plReparse" runat="server" ControlName="cmdReparse" ResourceKey="plReparse" Suffix=":" /></td>
            <td><asp:LinkButton ID="cmdReparse" runat="server" CssClass="CommandButton" resourcekey="cmdReparse" CausesValidation="false" /></td>
        </tr>
    </table>
    <p>
        <asp:LinkButton ID="cmdUpdate" runat="server" CssClass="CommandButton" resourcekey="cmdUpdate" />&nbsp;
        <asp:LinkButton ID="cmdDelete" runat="server" CssClass="CommandButton" resourcekey="cmdDelete" CausesValidation="false" />&nbsp;
        <asp:LinkButton ID="cmdCancel" runat="server" CssClass="CommandButton" resourcekey="cmdCancel" CausesValidation="false" />
    </p>
</asp:Panel>
<p><asp:HyperLink ID="cmdBackBottom" runat="server" CssClass="CommandButton" resourcekey="cmdBack" /></p>
