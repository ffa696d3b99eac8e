<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Admin.GetHelp" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="dnnwc" Namespace="DotNetNuke.UI.WebControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="dmx" TagName="SelectDate" Src="~/DesktopModules/Welnovel/DMX/Controls/SelectDate.ascx" %>
<h3><asp:Label ID="lblStep1" runat="server" resourcekey="lblStep1" /></h3>
<table class="dmxForm">
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plBody" runat="server" ControlName="txtBody" ResourceKey="plBody" Suffix=":" /></td>
        <td><dnnwc:DNNRichTextEditControl ID="txtBody" runat="server" /></td>
    </tr>
</table>
<h3><asp:Label ID="lblStep2" runat="server" resourcekey="lblStep2" /></h3>
<table class="dmxForm">
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plServerInfo" runat="server" ControlName="chkServerInfo" ResourceKey="plServerInfo" Suffix=":" /></td>
        <td><asp:CheckBox ID="chkServerInfo" runat="server" Checked="true" /></td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plHostInfo" runat="server" ControlName="chkHostInfo" ResourceKey="plHostInfo" Suffix=":" /></td>
        <td><asp:CheckBox ID="chkHostInfo" runat="server" Checked="true" /></td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plWebConfig" runat="server" ControlName="chkWebConfig" ResourceKey="plWebConfig" Suffix=":" /></td>
        <td><asp:CheckBox ID="chkWebConfig" runat="server" Checked="true" /></td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plGenUsageInfo" runat="server" ControlName="chkGenUsageInfo" ResourceKey="plGenUsageInfo" Suffix=":" /></td>
        <td><asp:CheckBox ID="chkGenUsageInfo" runat="server" Checked="true" /></td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plFileSystem" runat="server" ControlName="chkFileSystem" ResourceKey="plFileSystem" Suffix=":" /></td>
        <td><asp:CheckBox ID="chkFileSystem" runat="server" Checked="true" /></td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plEventLog" runat="server" ControlName="chkEventLog" ResourceKey="plEventLog" Suffix=":" /></td>
        <td><asp:CheckBox ID="chkEventLog" runat="server" AutoPostBack="true" /></td>
    </tr>
</table>
<asp:Panel ID="pnlEventLog" runat="server" Visible="false">
    <table class="dmxForm">
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plEventsOnlyWelnovel" runat="server" ControlName="chkEventsOnlyWelnovel" ResourceKey="plEventsOnlyWelnovel" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkEventsOnlyWelnovel" runat="server" Checked="true" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plNrEvents" runat="server" ControlName="txtNrEvents" ResourceKey="plNrEvents" Suffix=":" /></td>
            <td><asp:TextBox ID="txtNrEvents" runat="server" Width="60" Text="100" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plEventsStart" runat="server" ControlName="dpEventsStart" ResourceKey="plEventsStart" Suffix=":" /></td>
            <td><dmx:SelectDate ID="dpEventsStart" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plEventsEnd" runat="server" ControlName="dpEventsEnd" ResourceKey="plEventsEnd" Suffix=":" /></td>
            <td><dmx:SelectDate ID="dpEventsEnd" runat="server" /></td>
        </tr>
    </table>
</asp:Panel>
<h3><asp:Label ID="lblStep3" runat="server" resourcekey="lblStep3" /></h3>
<p><asp:Label ID="lblCreateHostAccount" runat="server" CssClass="Normal" resourcekey="lblCreateHostAccount" /></p>
<table class="dmxForm">
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plCreateHost" runat="server" ControlName="chkCreateHost" ResourceKey="plCreateHost" Suffix=":" /></td>
        <td><asp:CheckBox ID="chkCreateHost" runat="server" /></td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plHostTimeout" runat="server" ControlName="dpHostTimeout" ResourceKey="plHostTimeout" Suffix=":" /></td>
        <td><dmx:SelectDate ID="dpHostTimeout" runat="server" /></td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plUrl" runat="server" ControlName="txtUrl" ResourceKey="plUrl" Suffix=":" /></td>
        <td><asp:TextBox ID="txtUrl" runat="server" Width="300" /></td>
    </tr>
</table>
<h3><asp:Label ID="lblStep4" runat="server" resourcekey="lblStep4" /></h3>
<p><asp:Label ID="lblSend" runat="server" CssClass="Normal" resourcekey="lblSend" /></p>
<table class="dmxForm">
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plViewInfo" runat="server" ControlName="cmdView" ResourceKey="plViewInfo" Suffix=":" /></td>
        <td><asp:Button ID="cmdView" runat="server" resourcekey="cmdView" CausesValidation="false" /></td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plReturnEmail" runat="server" ControlName="txtEmail" ResourceKey="plReturnEmail" Suffix=":" /></td>
        <td><asp:TextBox ID="txtEmail" runat="server" Width="300" /></td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plSend" runat="server" ControlName="cmdSend" ResourceKey="plSend" Suffix=":" /></td>
        <td><asp:Button ID="cmdSend" runat="server" resourcekey="cmdSend" /></td>
    </tr>
</table>
<p><asp:LinkButton ID="cmdReturn" runat="server" CssClass="CommandButton" resourcekey="cmdReturn" CausesValidation="false" /></p>
