<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Controls.Admin.RssSettings" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<p><asp:Label ID="lblNoteModule" runat="server" CssClass="Normal" resourcekey="lblNoteModule" /></p>
<table class="dmxForm">
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plEnabled" runat="server" ControlName="chkEnabled" ResourceKey="plEnabled" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkEnabled" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plShowIcon" runat="server" ControlName="chkShowIcon" ResourceKey="plShowIcon" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkShowIcon" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plOnlyAnon" runat="server" ControlName="chkOnlyAnon" ResourceKey="plOnlyAnon" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkOnlyAnon" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plDownloadLinks" runat="server" ControlName="chkDownloadLinks" ResourceKey="plDownloadLinks" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkDownloadLinks" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plNumberOfItems" runat="server" ControlName="txtNumberOfItems" ResourceKey="plNumberOfItems" Suffix=":" /></td>
            <td><asp:TextBox ID="txtNumberOfItems" runat="server" Width="60" /> <asp:CompareValidator ID="Comparevalidator1" runat="server" ControlToValidate="txtNumberOfItems" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" CssClass="NormalRed" resourcekey="valNumber" ErrorMessage="Enter a whole number." /> <asp:RequiredFieldValidator ID="Requiredfieldvalidator1" runat="server" ControlToValidate="txtNumberOfItems" Display="Dynamic" CssClass="NormalRed" resourcekey="valRequired" ErrorMessage="A value is required." /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plMaxAge" runat="server" ControlName="txtMaxAge" ResourceKey="plMaxAge" Suffix=":" /></td>
            <td><asp:TextBox ID="txtMaxAge" runat="server" Width="60" /> <asp:CompareValidator ID="Comparevalidator2" runat="server" ControlToValidate="txtMaxAge" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" CssClass="NormalRed" resourcekey="valNumber" ErrorMessage="Enter a whole number." /> <asp:RequiredFieldValidator ID="Requiredfieldvalidator2" runat="server" ControlToValidate="txtMaxAge" Display="Dynamic" CssClass="NormalRed" resourcekey="valRequired" ErrorMessage="A value is required." /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plCategoryId" runat="server" ControlName="ddCategory" ResourceKey="plCategoryId" Suffix=":" /></td>
            <td><asp:DropDownList ID="ddCategory" runat="server" DataTextField="CategoryName" DataValueField="CategoryId" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plRowFilter" runat="server" ControlName="txtRowFilter" ResourceKey="plRowFilter" Suffix=":" /></td>
            <td><asp:TextBox ID="txtRowFilter" runat="server" Width="300" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plSortOrder" runat="server" ControlName="txtSortOrder" ResourceKey="plSortOrder" Suffix=":" /></td>
            <td><asp:TextBox ID="txtSortOrder" runat="server" Width="300" /></td>
        </tr>
</table>
<p>
    <asp:LinkButton ID="cmdUpdate" runat="server" CssClass="CommandButton" resourcekey="cmdUpdate" />&nbsp;
    <asp:LinkButton ID="cmdCancel" runat="server" CssClass="CommandButton" resourcekey="cmdCancel" CausesValidation="false" />
</p>
