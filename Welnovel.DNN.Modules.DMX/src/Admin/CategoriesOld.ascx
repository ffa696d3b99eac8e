<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Admin.CategoriesOld" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<table class="dmxForm">
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plUpdateNames" runat="server" ControlName="chkUpdateNames" ResourceKey="plUpdateNames" Suffix=":" /></td>
        <td><asp:CheckBox ID="chkUpdateNames" runat="server" Checked="true" /></td>
    </tr>
</table>
<asp:DataGrid ID="dgCategories" runat="server" AutoGenerateColumns="false" OnItemCommand="gridClicked" CssClass="dmxGrid" GridLines="None" CellPadding="2">
    <HeaderStyle CssClass="NormalBold" />
    <ItemStyle CssClass="Normal" />
    <Columns>
        <asp:TemplateColumn>
            <ItemTemplate>
                <asp:CheckBox ID="chkChecked" runat="server" />
                <asp:HiddenField ID="hidId" runat="server" Value='<%# Eval("CategoryId") %>' />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="Category">
            <ItemTemplate>
                <span style='padding-left:<%# (((int)Eval("Level")) - 1) * 20 %>px'></span>
                <asp:TextBox ID="txtName" runat="server" Width="250" Text='<%# Eval("CategoryName") %>' />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn>
            <ItemTemplate>
                <asp:LinkButton ID="cmdUp" runat="server" CommandName="U" CommandArgument='<%# Eval("CategoryId") %>' Text="&uarr;" ToolTip="Up" />
                <asp:LinkButton ID="cmdDown" runat="server" CommandName="D" CommandArgument='<%# Eval("CategoryId") %>' Text="&darr;" ToolTip="Down" />
                <asp:LinkButton ID="cmdLeft" runat="server" CommandName="L" CommandArgument='<%# Eval("CategoryId") %>' Text="&larr;" ToolTip="Left" />
                <asp:LinkButton ID="cmdRight" runat="server" CommandName="R" CommandArgument='<%# Eval("CategoryId") %>' Text="&rarr;" ToolTip="Right" />
            </ItemTemplate>
        </asp:TemplateColumn>
    </Columns>
</asp:DataGrid>
<p>
    <asp:LinkButton ID="cmdDelete" runat="server" CssClass="CommandButton" resourcekey="cmdDeleteSelected" />&nbsp;
    <asp:LinkButton ID="cmdReturn" runat="server" CssClass="CommandButton" resourcekey="cmdReturn" />
</p>
