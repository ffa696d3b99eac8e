<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Services.Storage.S3StorageProvider.Settings" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<table class="dmxForm">
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="lblUseAmazon" runat="server" ControlName="chkUseAmazon" ResourceKey="lblUseAmazon" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkUseAmazon" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="lblRegion" runat="server" ControlName="ddRegion" ResourceKey="lblRegion" Suffix=":" /></td>
            <td><asp:DropDownList ID="ddRegion" runat="server" /></td>
        </tr>
</table>
<asp:Panel ID="pnlNotAmazon" runat="server">
<table class="dmxForm">
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plServiceUrl" runat="server" ControlName="txtServiceUrl" ResourceKey="plServiceUrl" Suffix=":" /></td>
            <td><asp:TextBox ID="txtServiceUrl" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="lblCustomRegion" runat="server" ControlName="txtCustomRegion" ResourceKey="lblCustomRegion" Suffix=":" /></td>
            <td><asp:TextBox ID="txtCustomRegion" runat="server" Width="150" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="lblForcePathStyle" runat="server" ControlName="chkForcePathStyle" ResourceKey="lblForcePathStyle" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkForcePathStyle" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="lblUseChunkEncoding" runat="server" ControlName="chkUseChunkEncoding" ResourceKey="lblUseChunkEncoding" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkUseChunkEncoding" runat="server" /></td>
        </tr>
</table>
</asp:Panel>
<table class="dmxForm">
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plAccessKeyId" runat="server" ControlName="txtAccessKeyId" ResourceKey="plAccessKeyId" Suffix=":" /></td>
            <td><asp:TextBox ID="txtAccessKeyId" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plSecretAccessKey" runat="server" ControlName="txtSecretAccessKey" ResourceKey="plSecretAccessKey" Suffix=":" /></td>
            <td><asp:TextBox ID="txtSecretAccessKey" runat="server" Width="300" TextMode="Password" /></td>
        </tr>
        <tr valign="top">
            <td class="SubHead"><dnn:LabelControl ID="plBucketName" runat="server" ControlName="txtBucketName" ResourceKey="plBucketName" Suffix=":" /></td>
            <td><asp:TextBox ID="txtBucketName" runat="server" Width="200" /> <asp:Button ID="cmdTest" runat="server" resourcekey="cmdTest" CausesValidation="false" /> <asp:Button ID="cmdCreate" runat="server" resourcekey="cmdCreate" CausesValidation="false" /><br /><asp:Label ID="lblResponse" runat="server" CssClass="Normal" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plRedirectionMechanism" runat="server" ControlName="ddRedirectionMechanism" ResourceKey="plRedirectionMechanism" Suffix=":" /></td>
            <td><asp:DropDownList ID="ddRedirectionMechanism" runat="server"><asp:ListItem Value="SECURE" resourcekey="RedirectSecure">Redirect with a signed, expiring link</asp:ListItem><asp:ListItem Value="NONE" resourcekey="RedirectNone">Stream through this server</asp:ListItem></asp:DropDownList></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="lblRedirectTimeout" runat="server" ControlName="txtRedirectTimeout" ResourceKey="lblRedirectTimeout" Suffix=":" /></td>
            <td><asp:TextBox ID="txtRedirectTimeout" runat="server" Width="60" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="lblSSE" runat="server" ControlName="chkSSE" ResourceKey="lblSSE" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkSSE" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plTimeout" runat="server" ControlName="txtTimeout" ResourceKey="plTimeout" Suffix=":" /></td>
            <td><asp:TextBox ID="txtTimeout" runat="server" Width="60" /></td>
        </tr>
</table>
