<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Admin.Categories" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<asp:Panel ID="pnlMain" runat="server" CssClass="dmxCategories">
    <script type="text/javascript">
        var dmxCatNewNode = '<%= GetNewNodeJSON.Replace("\\", "\\\\").Replace("'", "\\'") %>';
        var dmxCatTreeId = '<%= tvCategories.ClientID %>';
        var dmxCatLanguagesId = '<%= ddLanguages.ClientID %>';
    </script>
    <p class="Normal">
        <%= LocalizeString("lblLanguage") %>
        <asp:DropDownList ID="ddLanguages" runat="server" />
    </p>
    <p class="Normal">
        <a href="javascript:dmxCatAdd(false)" class="CommandButton"><%= LocalizeString("cmdAddCategory") %></a> |
        <a href="javascript:dmxCatAdd(true)" class="CommandButton"><%= LocalizeString("cmdAddSubCategory") %></a> |
        <a href="javascript:dmxCatRename()" class="CommandButton"><%= LocalizeString("cmdRename") %></a> |
        <a href="javascript:dmxCatDelete()" class="CommandButton"><%= LocalizeString("cmdDeleteCategory") %></a> |
        <a href="javascript:dmxCatMove(-1)" class="CommandButton"><%= LocalizeString("cmdUp") %></a> |
        <a href="javascript:dmxCatMove(1)" class="CommandButton"><%= LocalizeString("cmdDown") %></a> |
        <a href="javascript:dmxCatOutdent()" class="CommandButton"><%= LocalizeString("cmdLeft") %></a>
    </p>
    <ComponentArt:TreeView ID="tvCategories" runat="server" CssClass="TreeView" ImagesBaseUrl="~/DesktopModules/Welnovel/DMX/images/16/" Height="400" Width="100%" />
    <p>
        <asp:LinkButton ID="cmdUpdate" runat="server" CssClass="CommandButton" resourcekey="cmdUpdate" />&nbsp;
        <asp:LinkButton ID="cmdCancel" runat="server" CssClass="CommandButton" resourcekey="cmdCancel" CausesValidation="false" />&nbsp;
        <asp:LinkButton ID="cmdBulkAdd" runat="server" CssClass="CommandButton" resourcekey="cmdBulkAdd" />&nbsp;
        <asp:LinkButton ID="cmdNoAjaxEdit" runat="server" CssClass="CommandButton" resourcekey="cmdNoAjaxEdit" CausesValidation="false" />
    </p>
</asp:Panel>
<asp:PlaceHolder ID="plhLegacy" runat="server" />
