<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Services.Storage.FileStorageProvider.Settings" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<table class="dmxForm">
        <tr valign="top">
            <td class="SubHead"><dnn:LabelControl ID="plRepLoc" runat="server" ControlName="optDMXDefault" ResourceKey="plRepLoc" Suffix=":" /></td>
            <td><asp:RadioButton ID="optDMXDefault" runat="server" GroupName="RepLoc" AutoPostBack="true" /> <asp:Label ID="lblDefText" runat="server" CssClass="Normal" resourcekey="lblDefText" /><br /><asp:RadioButton ID="optDMXExternal" runat="server" GroupName="RepLoc" AutoPostBack="true" resourcekey="optDMXExternal" /> <asp:TextBox ID="txtDMXExternal" runat="server" Width="300" /> <asp:CustomValidator ID="valDMXExternal" runat="server" ControlToValidate="txtDMXExternal" ValidateEmptyText="true" Display="Dynamic" CssClass="NormalRed" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plSubDir" runat="server" ControlName="cboSubDir" ResourceKey="plSubDir" Suffix=":" /></td>
            <td><asp:DropDownList ID="cboSubDir" runat="server"><asp:ListItem Value="None" resourcekey="SubDirNone">None</asp:ListItem><asp:ListItem Value="Yearly" resourcekey="SubDirYearly">Yearly</asp:ListItem><asp:ListItem Value="Monthly" resourcekey="SubDirMonthly">Monthly</asp:ListItem><asp:ListItem Value="Daily" resourcekey="SubDirDaily">Daily</asp:ListItem></asp:DropDownList></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plChangeFileExtensions" runat="server" ControlName="chkChangeFileExtensions" ResourceKey="plChangeFileExtensions" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkChangeFileExtensions" runat="server" /></td>
        </tr>
</table>
