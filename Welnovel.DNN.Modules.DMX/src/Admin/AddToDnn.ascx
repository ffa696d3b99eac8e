<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Admin.AddToDnn" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="dmxroot" Namespace="Welnovel.DNN.Modules.DMX" Assembly="Welnovel.DNN.Modules.DMX" %>
<p class="Normal"><%= LocalizeString("lblHelp") %></p>
<table class="dmxForm">
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plFolder" runat="server" ControlName="ddFolder" ResourceKey="plFolder" Suffix=":" /></td>
            <td><dmxroot:FileDropDownSelect ID="ddFolder" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plFolderName" runat="server" ControlName="txtFolderName" ResourceKey="plFolderName" Suffix=":" /></td>
            <td><asp:TextBox ID="txtFolderName" runat="server" Width="300" /> <asp:RequiredFieldValidator ID="valFolderName" runat="server" ControlToValidate="txtFolderName" Display="Dynamic" CssClass="NormalRed" resourcekey="valRequired" ErrorMessage="A value is required." /></td>
        </tr>
</table>
<p><asp:Label ID="lblMessage" runat="server" CssClass="NormalRed" /></p>
<p>
    <asp:LinkButton ID="cmdAdd" runat="server" CssClass="CommandButton" resourcekey="cmdAdd" />&nbsp;
    <asp:LinkButton ID="cmdCancel" runat="server" CssClass="CommandButton" resourcekey="cmdCancel" CausesValidation="false" />
</p>
