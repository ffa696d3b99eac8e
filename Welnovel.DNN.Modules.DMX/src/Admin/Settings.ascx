<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Controls.Admin.Settings" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="dmxroot" Namespace="Welnovel.DNN.Modules.DMX" Assembly="Welnovel.DNN.Modules.DMX" %>
<%@ Register TagPrefix="dmx" TagName="CategoryDropDownSelect" Src="~/DesktopModules/Welnovel/DMX/Controls/CategoryDropDownSelect.ascx" %>
<table class="dmxForm">
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plRootColl" runat="server" ControlName="ddRootSelect" ResourceKey="plRootColl" Suffix=":" /></td>
            <td><dmxroot:FileDropDownSelect ID="ddRootSelect" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plRootPattern" runat="server" ControlName="txtRootPattern" ResourceKey="plRootPattern" Suffix=":" /></td>
            <td><asp:TextBox ID="txtRootPattern" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plAutoCreateRoot" runat="server" ControlName="chkAutoCreateRoot" ResourceKey="plAutoCreateRoot" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkAutoCreateRoot" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plAutoInheritPermission" runat="server" ControlName="chkAutoInheritPermission" ResourceKey="plAutoInheritPermission" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkAutoInheritPermission" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plAutoAddViewPermission" runat="server" ControlName="chkAutoAddViewPermission" ResourceKey="plAutoAddViewPermission" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkAutoAddViewPermission" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plAutoAddAddPermission" runat="server" ControlName="chkAutoAddAddPermission" ResourceKey="plAutoAddAddPermission" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkAutoAddAddPermission" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plAutoAddSubscription" runat="server" ControlName="chkAutoAddSubscription" ResourceKey="plAutoAddSubscription" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkAutoAddSubscription" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plAutoUnifyChildren" runat="server" ControlName="chkAutoUnifyChildren" ResourceKey="plAutoUnifyChildren" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkAutoUnifyChildren" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plDefaultSortOrder" runat="server" ControlName="txtDefaultSortOrder" ResourceKey="plDefaultSortOrder" Suffix=":" /></td>
            <td><asp:TextBox ID="txtDefaultSortOrder" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plRootCat" runat="server" ControlName="ddCatRootSelect" ResourceKey="plRootCat" Suffix=":" /></td>
            <td><dmx:CategoryDropDownSelect ID="ddCatRootSelect" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plLimitCategoriesToCollection" runat="server" ControlName="chkLimitCategoriesToCollection" ResourceKey="plLimitCategoriesToCollection" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkLimitCategoriesToCollection" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plShowDeletedInline" runat="server" ControlName="chkShowDeletedInline" ResourceKey="plShowDeletedInline" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkShowDeletedInline" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plStartup" runat="server" ControlName="ddStartup" ResourceKey="plStartup" Suffix=":" /></td>
            <td><asp:DropDownList ID="ddStartup" runat="server" AutoPostBack="true" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plStartupOther" runat="server" ControlName="txtStartup" ResourceKey="plStartupOther" Suffix=":" /></td>
            <td><asp:TextBox ID="txtStartup" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plDefaultEditPane" runat="server" ControlName="ddDefaultEditPane" ResourceKey="plDefaultEditPane" Suffix=":" /></td>
            <td><asp:DropDownList ID="ddDefaultEditPane" runat="server" AutoPostBack="true" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plDefaultEditPaneOther" runat="server" ControlName="txtDefaultEditPane" ResourceKey="plDefaultEditPaneOther" Suffix=":" /></td>
            <td><asp:TextBox ID="txtDefaultEditPane" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plServeBootstrap" runat="server" ControlName="chkServeBootstrap" ResourceKey="plServeBootstrap" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkServeBootstrap" runat="server" /></td>
        </tr>
</table>
<asp:Panel ID="pnlViewSettings" runat="server" />
