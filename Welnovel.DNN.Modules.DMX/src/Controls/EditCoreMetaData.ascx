<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Controls.EditCoreMetaData" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="dmx" Namespace="Welnovel.DNN.Modules.DMX.UI.WebControls" Assembly="Welnovel.DNN.Modules.DMX" %>
<%@ Register TagPrefix="dmxc" Namespace="Welnovel.DNN.Modules.DMX.Controls" Assembly="Welnovel.DNN.Modules.DMX" %>
<table class="dmxForm" width="100%">
    <tr id="trEntryType" runat="server">
        <td class="SubHead"><dnn:LabelControl ID="plEntryType" runat="server" ControlName="ddEntryType" ResourceKey="plEntryType" Suffix=":" /></td>
        <td><asp:DropDownList ID="ddEntryType" runat="server" DataTextField="Name" DataValueField="ExtensionKey" /></td>
    </tr>
    <tr id="trUploadedFiles" runat="server" valign="top">
        <td class="SubHead"><dnn:LabelControl ID="plUploadedFiles" runat="server" ResourceKey="plUploadedFiles" Suffix=":" /></td>
        <td class="Normal"><asp:PlaceHolder ID="plhUploadedFiles" runat="server" /></td>
    </tr>
    <tr id="trUnzip" runat="server">
        <td class="SubHead"><dnn:LabelControl ID="plUnzip" runat="server" ControlName="chkUnzip" ResourceKey="plUnzip" Suffix=":" /></td>
        <td>
            <asp:CheckBox ID="chkUnzip" runat="server" />
            <asp:CheckBox ID="chkUseNameAsFolder" runat="server" />
            <asp:Label ID="lblUseNameAsFolder" runat="server" CssClass="Normal" resourcekey="lblUseNameAsFolder" />
        </td>
    </tr>
    <tr id="trDescription" runat="server">
        <td class="SubHead"><dnn:LabelControl ID="plDescription" runat="server" ControlName="steTitle" ResourceKey="plDescription" Suffix=":" /></td>
        <td><dmx:ShortTextEdit ID="steTitle" runat="server" /> <asp:Label ID="lblDescriptionReq" runat="server" CssClass="NormalRed" Text="*" /></td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plAuthor" runat="server" ControlName="txtAuthor" ResourceKey="plAuthor" Suffix=":" /></td>
        <td><asp:TextBox ID="txtAuthor" runat="server" Width="300" /></td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plKeywords" runat="server" ControlName="txtKeywords" ResourceKey="plKeywords" Suffix=":" /></td>
        <td><asp:TextBox ID="txtKeywords" runat="server" Width="300" /></td>
    </tr>
    <tr id="trVersionsToKeep" runat="server">
        <td class="SubHead"><dnn:LabelControl ID="plVersionsToKeep" runat="server" ControlName="txtVersionsToKeep" ResourceKey="plVersionsToKeep" Suffix=":" /></td>
        <td><asp:TextBox ID="txtVersionsToKeep" runat="server" Width="60" /></td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plVisibilityDates" runat="server" ResourceKey="plVisibilityDates" Suffix=":" /></td>
        <td>
            <asp:HiddenField ID="hidPublishFrom" runat="server" />
            <asp:HiddenField ID="hidPublishTo" runat="server" />
            <div id="divVisibilityDate" runat="server" class="dmxVisibilityDate"></div>
        </td>
    </tr>
    <tr valign="top">
        <td class="SubHead"><dnn:LabelControl ID="plRemarks" runat="server" ControlName="lteRemarks" ResourceKey="plRemarks" Suffix=":" /></td>
        <td><dmxc:LongTextEdit ID="lteRemarks" runat="server" /></td>
    </tr>
    <tr id="trThumbnail" runat="server" valign="top">
        <td class="SubHead"><dnn:LabelControl ID="plThumbnail" runat="server" ControlName="uplThumbnail" ResourceKey="plThumbnail" Suffix=":" /></td>
        <td>
            <asp:PlaceHolder ID="plhThumbnail" runat="server" />
            <asp:CheckBox ID="chkUseThumbnail" runat="server" />
            <asp:Label ID="lblUseThumbnail" runat="server" CssClass="Normal" resourcekey="lblUseThumbnail" /><br />
            <asp:FileUpload ID="uplThumbnail" runat="server" />
            <asp:Button ID="cmdRegenerateThumbnail" runat="server" resourcekey="cmdRegenerateThumbnail" CausesValidation="false" />
        </td>
    </tr>
</table>
