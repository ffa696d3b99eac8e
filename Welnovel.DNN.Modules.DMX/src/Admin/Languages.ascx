<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Controls.Admin.Languages" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<%@ Register TagPrefix="dmxcom" Namespace="Welnovel.DNN.Modules.DMX.Common" Assembly="Welnovel.DNN.Modules.DMX.Core" %>
<p><asp:Label ID="lblHelp" runat="server" CssClass="Normal" resourcekey="lblHelp" /></p>
<table class="dmxForm">
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plLocale" runat="server" ControlName="ddLocale" ResourceKey="plLocale" Suffix=":" /></td>
        <td><asp:DropDownList ID="ddLocale" runat="server" AutoPostBack="true" DataTextField="Text" DataValueField="Code" /></td>
    </tr>
</table>
<dmxcom:XslTransformation ID="trLanguagePacks" runat="server" />
<ComponentArt:CallBack ID="cbFeedBack" runat="server" CssClass="dmxFeedback" />
<p>
    <asp:LinkButton ID="cmdDownload" runat="server" CssClass="CommandButton" resourcekey="cmdDownload" />&nbsp;
    <asp:LinkButton ID="cmdReturn" runat="server" CssClass="CommandButton" resourcekey="cmdReturn" CausesValidation="false" />
</p>
<script type="text/javascript">
    if (<%= (!cmdDownload.Enabled).ToString().ToLower() %>) {
        setInterval(function () { var cb = window['<%= cbFeedBack.ClientID %>']; if (cb) { cb.callback(); } }, 3000);
    }
</script>
