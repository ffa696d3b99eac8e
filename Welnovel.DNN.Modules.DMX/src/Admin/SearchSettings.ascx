<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Controls.Admin.SearchSettings" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<p><asp:Label ID="lblNotePortal" runat="server" CssClass="Normal" resourcekey="lblNotePortal" /></p>
<table class="dmxForm">
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plMaxSearchResults" runat="server" ControlName="txtMaxSearchResults" ResourceKey="plMaxSearchResults" Suffix=":" /></td>
        <td>
            <asp:TextBox ID="txtMaxSearchResults" runat="server" Width="60" />
            <asp:CompareValidator ID="valMaxSearchResults" runat="server" ControlToValidate="txtMaxSearchResults" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" CssClass="NormalRed" resourcekey="valMaxSearchResults" ErrorMessage="Enter a whole number." />
        </td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plSearchProvider" runat="server" ControlName="ddSearchProvider" ResourceKey="plSearchProvider" Suffix=":" /></td>
        <td><asp:DropDownList ID="ddSearchProvider" runat="server" AutoPostBack="true" DataTextField="FriendlyName" DataValueField="ProviderName" /></td>
    </tr>
</table>
<asp:PlaceHolder ID="plhSettings" runat="server" />
<p>
    <asp:LinkButton ID="cmdUpdate" runat="server" CssClass="CommandButton" resourcekey="cmdUpdate" />&nbsp;
    <asp:HyperLink ID="cmdCancel" runat="server" CssClass="CommandButton" resourcekey="cmdCancel" CausesValidation="false" />
</p>
