<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Dispatch" %>
<asp:PlaceHolder ID="plhContent" runat="server" />
<div class="dmxRss"><asp:HyperLink ID="hlRss" runat="server" CssClass="CommandButton"><asp:Image ID="imgRss" runat="server" AlternateText="RSS" CssClass="dmxRssIcon" /></asp:HyperLink></div>
