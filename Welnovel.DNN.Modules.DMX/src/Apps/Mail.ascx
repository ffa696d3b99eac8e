<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Apps.Mail" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<asp:Label ID="lblReport" runat="server" CssClass="Normal" />
<dnn:SectionHeadControl ID="dshSendWhat" runat="server" Section="tblSendWhat" ResourceKey="dshSendWhat" IncludeRule="true" IsExpanded="true" />
<table id="tblSendWhat" runat="server" class="dmxForm">
    <tr valign="top">
        <td class="SubHead"><dnn:LabelControl ID="plDocumentList" runat="server" ResourceKey="plDocumentList" Suffix=":" /></td>
        <td><asp:Label ID="lblDocumentList" runat="server" CssClass="Normal" /></td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plSendMethod" runat="server" ControlName="ddSendMethod" ResourceKey="plSendMethod" Suffix=":" /></td>
        <td>
            <asp:DropDownList ID="ddSendMethod" runat="server" AutoPostBack="true">
                <asp:ListItem Value="LINK" resourcekey="SendLink">As a download link</asp:ListItem>
                <asp:ListItem Value="ATTACHMENT" resourcekey="SendAttachment">As an attachment</asp:ListItem>
            </asp:DropDownList>
        </td>
    </tr>
</table>
<dnn:SectionHeadControl ID="dshSendTo" runat="server" Section="tblSendTo" ResourceKey="dshSendTo" IncludeRule="true" IsExpanded="true" />
<table id="tblSendTo" runat="server" class="dmxForm">
    <tr valign="top">
        <td class="SubHead"><dnn:LabelControl ID="plSendTo" runat="server" ResourceKey="plSendTo" Suffix=":" /></td>
        <td>
            <ComponentArt:TabStrip ID="ToTabs" runat="server" MultiPageId="ToPages">
                <ComponentArt:TabStripTab ID="ToTabFree" runat="server" PageViewId="TabPageFree" />
                <ComponentArt:TabStripTab ID="ToTabUsers" runat="server" PageViewId="TabPageUsers" />
                <ComponentArt:TabStripTab ID="ToTabRoles" runat="server" PageViewId="TabPageRoles" />
            </ComponentArt:TabStrip>
            <ComponentArt:MultiPage ID="ToPages" runat="server">
                <ComponentArt:PageView ID="TabPageFree" runat="server">
                    <asp:TextBox ID="txtTo" runat="server" TextMode="MultiLine" Rows="4" Width="350" />
                </ComponentArt:PageView>
                <ComponentArt:PageView ID="TabPageUsers" runat="server">
                    <asp:Label ID="lblUsername" runat="server" CssClass="SubHead" resourcekey="lblUsername" />
                    <asp:TextBox ID="txtUsername" runat="server" Width="200" />
                    <asp:Button ID="cmdAddUser" runat="server" resourcekey="cmdAddUser" CausesValidation="false" /><br />
                    <asp:ListBox ID="lbUsers" runat="server" Rows="5" Width="350" />
                    <asp:Button ID="cmdRemoveUser" runat="server" resourcekey="cmdRemoveUser" CausesValidation="false" />
                </ComponentArt:PageView>
                <ComponentArt:PageView ID="TabPageRoles" runat="server">
                    <asp:CheckBoxList ID="chkRoles" runat="server" DataTextField="RoleName" DataValueField="RoleID" CssClass="Normal" />
                </ComponentArt:PageView>
            </ComponentArt:MultiPage>
        </td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plCCMe" runat="server" ControlName="chkCCMe" ResourceKey="plCCMe" Suffix=":" /></td>
        <td><asp:CheckBox ID="chkCCMe" runat="server" /></td>
    </tr>
</table>
<dnn:SectionHeadControl ID="dshOptions" runat="server" Section="tblOptions" ResourceKey="dshOptions" IncludeRule="true" IsExpanded="true" />
<table id="tblOptions" runat="server" class="dmxForm">
    <tr id="trAvailability" runat="server">
        <td class="SubHead"><dnn:LabelControl ID="plAvailability" runat="server" ControlName="datePicker" ResourceKey="plAvailability" Suffix=":" /></td>
        <td>
            <ComponentArt:Calendar ID="datePicker" runat="server" ControlType="Picker" AssociatedCalendarId="datePopup" ClientEvents-OnSelectionChanged="onPickerChange" />
            <asp:Image ID="imgCal" runat="server" CssClass="dmxCalendarButton" AlternateText="[...]" />
            <ComponentArt:Calendar ID="datePopup" runat="server" ControlType="Calendar" PopUp="true" ClientEvents-OnSelectionChanged="onCalendarChange" />
        </td>
    </tr>
    <tr id="trDownloads" runat="server">
        <td class="SubHead"><dnn:LabelControl ID="plDownloads" runat="server" ControlName="txtDownloads" ResourceKey="plDownloads" Suffix=":" /></td>
        <td>
            <asp:TextBox ID="txtDownloads" runat="server" Width="60" />
            <asp:CompareValidator ID="valDownloads" runat="server" ControlToValidate="txtDownloads" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" CssClass="NormalRed" resourcekey="valDownloads" ErrorMessage="Enter a whole number." />
        </td>
    </tr>
</table>
<dnn:SectionHeadControl ID="dshEmail" runat="server" Section="tblEmail" ResourceKey="dshEmail" IncludeRule="true" IsExpanded="true" />
<table id="tblEmail" runat="server" class="dmxForm">
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plSubject" runat="server" ControlName="txtSubject" ResourceKey="plSubject" Suffix=":" /></td>
        <td>
            <asp:TextBox ID="txtSubject" runat="server" Width="400" />
            <asp:RequiredFieldValidator ID="reqSubject" runat="server" ControlToValidate="txtSubject" Display="Dynamic" CssClass="NormalRed" resourcekey="reqSubject" ErrorMessage="A subject is required." />
        </td>
    </tr>
    <tr valign="top">
        <td class="SubHead"><dnn:LabelControl ID="plBody" runat="server" ControlName="txtBody" ResourceKey="plBody" Suffix=":" /></td>
        <td><dnn:TextEditor ID="txtBody" runat="server" Width="400" Height="250" /></td>
    </tr>
    <tr>
        <td class="SubHead"><dnn:LabelControl ID="plReplaceTokens" runat="server" ControlName="chkReplaceTokens" ResourceKey="plReplaceTokens" Suffix=":" /></td>
        <td><asp:CheckBox ID="chkReplaceTokens" runat="server" /></td>
    </tr>
</table>
<p>
    <asp:LinkButton ID="cmdSend" runat="server" CssClass="CommandButton" resourcekey="cmdSend" />&nbsp;
    <asp:LinkButton ID="cmdCancel" runat="server" CssClass="CommandButton" resourcekey="cmdCancel" CausesValidation="false" />
</p>
