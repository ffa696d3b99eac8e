<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Admin.Import" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<table class="dmxForm">
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plDirectory" runat="server" ControlName="txtDirectory" ResourceKey="plDirectory" Suffix=":" /></td>
        <td><asp:TextBox ID="txtDirectory" runat="server" Width="300" />&nbsp;<asp:LinkButton ID="cmdTest" runat="server" CssClass="CommandButton" resourcekey="cmdTest" /></td>
    </tr>
</table>
<p><asp:Label ID="lblImport" runat="server" CssClass="Normal" /></p>
<p>
    <asp:LinkButton ID="cmdImport" runat="server" CssClass="CommandButton" resourcekey="cmdImport" />&nbsp;
    <asp:LinkButton ID="cmdCancel" runat="server" CssClass="CommandButton" CausesValidation="false" />
</p>
