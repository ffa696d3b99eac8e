<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.EditContent" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<table class="dmxForm" width="100%">
    <tr id="trFilename" runat="server">
        <td class="SubHead"><dnn:LabelControl ID="plFilename" runat="server" ControlName="txtFilename" ResourceKey="plFilename" Suffix=":" /></td>
        <td><asp:TextBox ID="txtFilename" runat="server" Width="300" /></td>
    </tr>
    <tr valign="top">
        <td class="SubHead"><dnn:LabelControl ID="plContent" runat="server" ResourceKey="plContent" Suffix=":" /></td>
        <td><asp:PlaceHolder ID="plhEditControl" runat="server" /></td>
    </tr>
</table>
<p>
    <asp:LinkButton ID="cmdSave" runat="server" CssClass="CommandButton" resourcekey="cmdSave" />&nbsp;
    <asp:LinkButton ID="cmdCancel" runat="server" CssClass="CommandButton" resourcekey="cmdCancel" CausesValidation="false" />
</p>
