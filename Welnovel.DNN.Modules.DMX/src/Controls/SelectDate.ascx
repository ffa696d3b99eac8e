<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Controls.SelectDate" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<table cellpadding="0" cellspacing="0" class="dmxSelectDate">
    <tr>
        <td><ComponentArt:Calendar ID="datePicker" runat="server" ControlType="Picker" AssociatedCalendarId="datePopup" ClientEvents-OnSelectionChanged="Picker_OnSelectionChanged" /></td>
        <td><img alt="[...]" class="dmxCalendarButton" onclick="Button_OnClick(this, <%= datePopup.ClientObjectId %>)" onmouseup="return Button_OnMouseUp(<%= datePopup.ClientObjectId %>)" /></td>
        <td id="tcTime" runat="server">
            <asp:TextBox ID="txtTime" runat="server" Width="50" />
            <asp:RegularExpressionValidator ID="valTime" runat="server" ControlToValidate="txtTime" ValidationExpression="^([01]?\d|2[0-3]):[0-5]\d$" Display="Dynamic" CssClass="NormalRed" />
        </td>
        <td id="tcClear" runat="server" class="dmxCalendarClear" title="Clear">&times;</td>
    </tr>
</table>
<ComponentArt:Calendar ID="datePopup" runat="server" ControlType="Calendar" PopUp="true" ClientEvents-OnSelectionChanged="Calendar_OnSelectionChanged" />
<asp:CustomValidator ID="reqDate" runat="server" Display="Dynamic" CssClass="NormalRed" />
<script type="text/javascript">
    function CheckDateReq_<%= datePopup.ClientObjectId %>(source, args) {
        args.IsValid = <%= datePicker.ClientObjectId %>.GetSelectedDate() != null;
    }
</script>
