<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Views.Search" %>
<script runat="server">
    protected void odsResults_ObjectCreating(object sender, ObjectDataSourceEventArgs e) { e.ObjectInstance = this; }
</script>
<asp:HiddenField ID="hidModuleId" runat="server" />
<asp:Panel ID="pnlQuickSearch" runat="server" DefaultButton="cmdQuickSearch" CssClass="dmxQuickSearch">
    <asp:TextBox ID="txtQuickSearch" runat="server" Width="250" />
    <asp:LinkButton ID="cmdQuickSearch" runat="server" CssClass="CommandButton" resourcekey="cmdSearch" />
</asp:Panel>
<asp:Panel ID="pnlAdvancedSearch" runat="server" CssClass="dmxAdvancedSearch">
    <table class="dmxForm">
        <tr><td><asp:DropDownList ID="dd1Field" runat="server" DataTextField="Text" DataValueField="Value" /></td><td><asp:DropDownList ID="dd1Selection" runat="server"><asp:ListItem Value="All" resourcekey="All">all words</asp:ListItem><asp:ListItem Value="Any" resourcekey="Any">any word</asp:ListItem><asp:ListItem Value="Phrase" resourcekey="Phrase">the phrase</asp:ListItem><asp:ListItem Value="Without" resourcekey="Without">without</asp:ListItem></asp:DropDownList></td><td><asp:TextBox ID="txt1Search" runat="server" Width="200" /></td><td><asp:CheckBox ID="chk1Exact" runat="server" Visible="false" /></td></tr>
        <tr><td><asp:DropDownList ID="dd2Field" runat="server" DataTextField="Text" DataValueField="Value" /></td><td><asp:DropDownList ID="dd2Selection" runat="server"><asp:ListItem Value="All" resourcekey="All">all words</asp:ListItem><asp:ListItem Value="Any" resourcekey="Any">any word</asp:ListItem><asp:ListItem Value="Phrase" resourcekey="Phrase">the phrase</asp:ListItem><asp:ListItem Value="Without" resourcekey="Without">without</asp:ListItem></asp:DropDownList></td><td><asp:TextBox ID="txt2Search" runat="server" Width="200" /></td><td><asp:CheckBox ID="chk2Exact" runat="server" Visible="false" /></td></tr>
        <tr><td><asp:DropDownList ID="dd3Field" runat="server" DataTextField="Text" DataValueField="Value" /></td><td><asp:DropDownList ID="dd3Selection" runat="server"><asp:ListItem Value="All" resourcekey="All">all words</asp:ListItem><asp:ListItem Value="Any" resourcekey="Any">any word</asp:ListItem><asp:ListItem Value="Phrase" resourcekey="Phrase">the phrase</asp:ListItem><asp:ListItem Value="Without" resourcekey="Without">without</asp:ListItem></asp:DropDownList></td><td><asp:TextBox ID="txt3Search" runat="server" Width="200" /></td><td><asp:CheckBox ID="chk3Exact" runat="server" Visible="false" /></td></tr>
        <tr><td><asp:DropDownList ID="dd4Field" runat="server" DataTextField="Text" DataValueField="Value" /></td><td><asp:DropDownList ID="dd4Selection" runat="server"><asp:ListItem Value="All" resourcekey="All">all words</asp:ListItem><asp:ListItem Value="Any" resourcekey="Any">any word</asp:ListItem><asp:ListItem Value="Phrase" resourcekey="Phrase">the phrase</asp:ListItem><asp:ListItem Value="Without" resourcekey="Without">without</asp:ListItem></asp:DropDownList></td><td><asp:TextBox ID="txt4Search" runat="server" Width="200" /></td><td><asp:CheckBox ID="chk4Exact" runat="server" Visible="false" /></td></tr>
        <tr>
            <td colspan="4">
                <asp:DropDownList ID="ddCombination" runat="server"><asp:ListItem Value="AND" resourcekey="AND">all rows must match</asp:ListItem><asp:ListItem Value="OR" resourcekey="OR">any row may match</asp:ListItem></asp:DropDownList>
                <asp:CheckBox ID="chkAllVersions" runat="server" resourcekey="chkAllVersions" />
                <asp:LinkButton ID="cmdSearch" runat="server" CssClass="CommandButton" resourcekey="cmdSearch" />
            </td>
        </tr>
    </table>
</asp:Panel>
<div id="divSearchResultsCategoryTree" runat="server" class="dmxSearchCategories"><%= GetCategoryTree() %></div>
<asp:ObjectDataSource ID="odsResults" runat="server" TypeName="Welnovel.DNN.Modules.DMX.Views.Search" OnObjectCreating="odsResults_ObjectCreating"
    SelectMethod="GetSearchResults" SelectCountMethod="GetRowCount" EnablePaging="true"
    SortParameterName="sort" StartRowIndexParameterName="startRow" MaximumRowsParameterName="pageSize">
    <SelectParameters>
        <asp:ControlParameter Name="ModuleId" ControlID="hidModuleId" PropertyName="Value" Type="Int32" />
    </SelectParameters>
</asp:ObjectDataSource>
<asp:GridView ID="gvResults" runat="server" DataSourceID="odsResults" AutoGenerateColumns="false" GridLines="None" ShowHeader="false" CssClass="dmxSearchResults" Width="100%">
    <Columns>
        <asp:TemplateField>
            <ItemTemplate>
                <div class="dmxSearchResult">
                    <a class="NormalBold" href="<%# BaseUrl + Eval("EntryId") %>"><%# Eval("Title") %></a><span class="Normal"><%# FormatRelevance(Eval("Rank")) %></span><br />
                    <span class="Normal"><%# Eval("Extract") %></span><br />
                    <span class="Normal"><%# FormatFolder((int)Eval("CollectionId"), Convert.ToString(Eval("FolderTitle"))) %> - <%# FormatDate((DateTime)Eval("LastModified")) %></span>
                </div>
            </ItemTemplate>
        </asp:TemplateField>
    </Columns>
</asp:GridView>
