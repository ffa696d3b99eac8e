<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Services.Search.LuceneSearchProvider.Settings" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<table class="dmxForm">
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plSearchDescending" runat="server" ControlName="chkSearchDescending" ResourceKey="plSearchDescending" Suffix=":" /></td>
            <td><asp:CheckBox ID="chkSearchDescending" runat="server" /></td>
        </tr>
        <tr>
            <td class="SubHead"><dnn:LabelControl ID="plMaxContentsSearchResults" runat="server" ControlName="txtMaxContentsSearchResults" ResourceKey="plMaxContentsSearchResults" Suffix=":" /></td>
            <td><asp:TextBox ID="txtMaxContentsSearchResults" runat="server" Width="60" /></td>
        </tr>
</table>
