<%@ Page AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Controls.Admin.LicenseManualCall" %>
<!DOCTYPE html>
<html>
<head>
    <title>License</title>
    <link rel="stylesheet" type="text/css" href="../module.css" />
</head>
<body>
<form id="form1" runat="server">
    <h2><asp:Label ID="lblDetails" runat="server" Text="1. License details" /></h2>
    <table class="dmxForm">
        <tr>
            <td class="SubHead"><asp:Label ID="plStatusT" runat="server" /></td>
            <td class="Normal"><%= License.Status() %><br /><asp:Label ID="plStatusH" runat="server" CssClass="Help" /></td>
        </tr>
        <tr>
            <td class="SubHead"><asp:Label ID="plTrialLicenseT" runat="server" /></td>
            <td><asp:CheckBox ID="chkTrialLicense" runat="server" AutoPostBack="true" /><br /><asp:Label ID="plTrialLicenseH" runat="server" CssClass="Help" /></td>
        </tr>
        <tr>
            <td class="SubHead"><asp:Label ID="plAccountT" runat="server" /></td>
            <td><asp:TextBox ID="txtAccount" runat="server" Width="300" /><br /><asp:Label ID="plAccountH" runat="server" CssClass="Help" /></td>
        </tr>
        <tr>
            <td class="SubHead"><asp:Label ID="plInvoiceT" runat="server" /></td>
            <td><asp:TextBox ID="txtInvoice" runat="server" Width="300" /><br /><asp:Label ID="plInvoiceH" runat="server" CssClass="Help" /></td>
        </tr>
    </table>
    <h2><asp:Label ID="lblServerKey" runat="server" Text="2. Server key" /></h2>
    <p><asp:Button ID="cmdGenerateServerKey" runat="server" /></p>
    <table class="dmxForm">
        <tr>
            <td class="SubHead"><asp:Label ID="plServerIdT" runat="server" /></td>
            <td><asp:TextBox ID="txtServerId" runat="server" TextMode="MultiLine" Rows="5" Width="500" ReadOnly="true" /><br /><asp:Label ID="plServerIdH" runat="server" CssClass="Help" /></td>
        </tr>
    </table>
    <p><asp:Label ID="lblHelp" runat="server" CssClass="Normal" /></p>
    <h2><asp:Label ID="lblActivate" runat="server" Text="3. Activation key" /></h2>
    <table class="dmxForm">
        <tr>
            <td class="SubHead"><asp:Label ID="plActivationKeyT" runat="server" /></td>
            <td><asp:TextBox ID="txtActivationKey" runat="server" TextMode="MultiLine" Rows="5" Width="500" /><br /><asp:Label ID="plActivationKeyH" runat="server" CssClass="Help" /></td>
        </tr>
    </table>
    <p><asp:Button ID="cmdUpload" runat="server" /></p>
    <h2><asp:Label ID="lblCheckLicense" runat="server" Text="4. Result" /></h2>
    <p><asp:Label ID="lblReport" runat="server" CssClass="Normal" /></p>
    <p><asp:LinkButton ID="cmdReturn" runat="server" CssClass="CommandButton" /></p>
</form>
</body>
</html>
