<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Admin.ControlPanel" %>
<div class="dmxControlPanel">
<asp:Repeater ID="rpButtons" runat="server">
    <ItemTemplate>
        <div class="dmxMgtButton">
            <a href="<%# ((Welnovel.DNN.Modules.DMX.Admin.ControlPanel.MgtButton)Container.DataItem).Url %>" title="<%# Server.HtmlEncode(((Welnovel.DNN.Modules.DMX.Admin.ControlPanel.MgtButton)Container.DataItem).Description) %>">
                <span class="dmxicon <%# ((Welnovel.DNN.Modules.DMX.Admin.ControlPanel.MgtButton)Container.DataItem).Icon %>"></span><br />
                <%# ((Welnovel.DNN.Modules.DMX.Admin.ControlPanel.MgtButton)Container.DataItem).Title %>
            </a>
        </div>
    </ItemTemplate>
</asp:Repeater>
</div>
<div style="clear:both"></div>
