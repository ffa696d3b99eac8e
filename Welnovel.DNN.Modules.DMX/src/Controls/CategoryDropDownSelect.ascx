<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Controls.CategoryDropDownSelect" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<ComponentArt:ComboBox ID="cbSelectCategory" runat="server" CssClass="comboBox">
    <ComponentArt:TreeView ID="tvCategories" runat="server" CssClass="TreeView" ImagesBaseUrl="~/images/" Height="250" ClientEvents-OnNodeSelect="dmxDropDownNodeSelect" />
    <ComponentArt:ClientTemplate ID="test_template" runat="server">## Text ##</ComponentArt:ClientTemplate>
</ComponentArt:ComboBox>
<asp:TextBox ID="txtCategoryId" runat="server" style="display:none" />
