<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Admin.Attributes" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="dmx" Namespace="Welnovel.DNN.Modules.DMX.UI.WebControls" Assembly="Welnovel.DNN.Modules.DMX" %>
<p><asp:Label ID="lblScope" runat="server" CssClass="SubHead" /></p>
<asp:Panel ID="pnlList" runat="server">
    <table id="tblCollection" runat="server" class="dmxForm">
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plInherit" runat="server" ControlName="chkInherit" ResourceKey="plInherit" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkInherit" runat="server" AutoPostBack="true" /></td>
        </tr>
    </table>
    <asp:DataList ID="dlAttributes" runat="server" DataKeyField="AttributeId" CssClass="dmxGrid" Width="100%">
        <HeaderTemplate>
            <span class="NormalBold"><asp:Label ID="lblNameHeader" runat="server" resourcekey="AttributeName" /></span>
        </HeaderTemplate>
        <ItemTemplate>
            <asp:LinkButton ID="cmdEdit" runat="server" CommandName="Edit" resourcekey="cmdEdit" CssClass="CommandButton" />
            <asp:LinkButton ID="cmdUp" runat="server" CommandName="Up" resourcekey="cmdUp" CssClass="CommandButton" />
            <asp:LinkButton ID="cmdDown" runat="server" CommandName="Down" resourcekey="cmdDown" CssClass="CommandButton" />
            <span class="Normal"><%# Eval("AttributeName") %> (<%# Eval("ValueType") %>)</span>
        </ItemTemplate>
    </asp:DataList>
    <p>
        <asp:LinkButton ID="cmdAdd" runat="server" CssClass="CommandButton" resourcekey="cmdAdd" />&nbsp;
        <asp:LinkButton ID="cmdReturn" runat="server" CssClass="CommandButton" resourcekey="cmdReturn" CausesValidation="false" />
    </p>
</asp:Panel>
<asp:Panel ID="pnlEdit" runat="server">
    <asp:HiddenField ID="hidAttributeId" runat="server" />
    <table class="dmxForm">
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plName" runat="server" ControlName="steAttName" ResourceKey="plName" Suffix=":" /></td>
            <td><dmx:ShortTextEdit ID="steAttName" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plType" runat="server" ControlName="ddTypes" ResourceKey="plType" Suffix=":" /></td>
            <td>
                <asp:DropDownList ID="ddTypes" runat="server" AutoPostBack="true">
                    <asp:ListItem Value="String">String</asp:ListItem>
                    <asp:ListItem Value="Integer">Integer</asp:ListItem>
                    <asp:ListItem Value="Double">Double</asp:ListItem>
                    <asp:ListItem Value="Date">Date</asp:ListItem>
                    <asp:ListItem Value="Boolean">Boolean</asp:ListItem>
                    <asp:ListItem Value="Select">Select</asp:ListItem>
                    <asp:ListItem Value="Custom">Custom</asp:ListItem>
                </asp:DropDownList>
            </td>
        </tr>
        <tr id="trControlToLoad" runat="server">
            <td class="SubHead"><dnn:LabelControl ID="plControlToLoad" runat="server" ControlName="txtControlToLoad" ResourceKey="plControlToLoad" Suffix=":" /></td>
            <td><asp:TextBox ID="txtControlToLoad" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plValues" runat="server" ControlName="txtValues" ResourceKey="plValues" Suffix=":" /></td>
            <td><asp:TextBox ID="txtValues" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plRequired" runat="server" ControlName="chkRequired" ResourceKey="plRequired" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkRequired" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plAppliesTo" runat="server" ControlName="txtEntryTypes" ResourceKey="plAppliesTo" Suffix=":" /></td>
            <td><asp:TextBox ID="txtEntryTypes" runat="server" Width="300" /></td>
        </tr>
    </table>
    <p>
        <asp:LinkButton ID="cmdUpdate" runat="server" CssClass="CommandButton" resourcekey="cmdUpdate" />&nbsp;
        <asp:LinkButton ID="cmdCancel" runat="server" CssClass="CommandButton" resourcekey="cmdCancel" CausesValidation="false" />&nbsp;
        <asp:LinkButton ID="cmdDelete" runat="server" CssClass="CommandButton" resourcekey="cmdDelete" CausesValidation="false" />
    </p>
</asp:Panel>
