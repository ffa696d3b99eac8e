<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Views.AjaxTwoPanel" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<div class="dmxView">
    <div class="dmxMenuBar">
        <ComponentArt:CallBack ID="MenuCallBack" runat="server" OnCallback="MenuCallBack_Callback" CssClass="dmxMenuCallBack">
            <ComponentArt:Menu ID="mnuMain" runat="server" Orientation="Horizontal" CssClass="dmxMenu" />
        </ComponentArt:CallBack>
        <div id="divAdmin" runat="server" class="dmxAdminMenu">
            <ComponentArt:Menu ID="mnuAdmin" runat="server" Orientation="Horizontal" CssClass="dmxMenu" />
            <asp:LinkButton ID="cmdResetMenus" runat="server" CssClass="CommandButton" resourcekey="cmdResetMenus" CausesValidation="false" />
        </div>
    </div>
    <ComponentArt:Splitter ID="Splitter1" runat="server" CssClass="dmxSplitter">
        <ComponentArt:SplitterLayout ID="Regular" runat="server" Orientation="Horizontal" PaneSizes="220px,*">
            <ComponentArt:SplitterPaneContent ID="TreeViewContent" runat="server">
                <ComponentArt:CallBack ID="TreeviewCallBack" runat="server">
                    <ComponentArt:TreeView ID="TreeView1" runat="server" CssClass="TreeView" ImagesBaseUrl="~/images/" DragAndDropEnabled="true" ClientEvents-OnNodeSelect="dmxTreeNodeSelect" ClientEvents-OnNodeDrop="dmxTreeNodeDrop" ClientEvents-OnContextMenu="dmxTreeContextMenu" />
                </ComponentArt:CallBack>
            </ComponentArt:SplitterPaneContent>
            <ComponentArt:SplitterPaneContent ID="GridContent" runat="server">
                <ComponentArt:CallBack ID="GridCallBack" runat="server" OnCallback="GridCallBack_Callback">
                    <ComponentArt:Grid ID="Grid1" runat="server" CssClass="dmxGrid" Width="100%" DataKeyField="EntryId" AllowMultipleSelect="true" ItemDraggingEnabled="true" ClientEvents-OnItemSelect="dmxGridItemSelect" ClientEvents-OnItemDoubleClick="dmxGridItemDoubleClick" ClientEvents-OnContextMenu="dmxGridContextMenu">
                        <ComponentArt:GridColumn runat="server" DataField="EntryId" Visible="false" />
                        <ComponentArt:GridColumn runat="server" DataField="EntryType" Visible="false" />
                        <ComponentArt:GridColumn runat="server" DataField="IsCollection" Visible="false" />
                        <ComponentArt:GridColumn runat="server" DataField="Icon16" HeadingText="Icon" Width="24" DataCellClientTemplateId="IconColumnTemplate" />
                        <ComponentArt:GridColumn runat="server" DataField="Title" HeadingText="Title" DataCellClientTemplateId="FirstColumnTemplate" />
                        <ComponentArt:GridColumn runat="server" DataField="IsLocked" HeadingText="IsLocked" Width="24" DataCellClientTemplateId="IsLockedColumnTemplate" />
                        <ComponentArt:GridColumn runat="server" DataField="LastModified" HeadingText="LastModified" FormatString="g" />
                        <ComponentArt:GridColumn runat="server" DataField="FileSize" HeadingText="FileSize" DataCellClientTemplateId="SizeColumnTemplate" DataCellCssClass="dmxRight" />
                        <ComponentArt:GridColumn runat="server" DataField="EntryId" HeadingText="Download" Width="24" DataCellClientTemplateId="DownloadColumnTemplate" />
                        <ComponentArt:ClientTemplate ID="IconColumnTemplate" runat="server"><span class="dmxGridIcon dmxType-## EntryType ##"></span></ComponentArt:ClientTemplate>
                        <ComponentArt:ClientTemplate ID="FirstColumnTemplate" runat="server"><a href="javascript:dmxOpen('## EntryId ##')" class="dmxTitle">## Title ##</a></ComponentArt:ClientTemplate>
                        <ComponentArt:ClientTemplate ID="IsLockedColumnTemplate" runat="server"><span class="dmxLocked-## IsLocked ##"></span></ComponentArt:ClientTemplate>
                        <ComponentArt:ClientTemplate ID="SizeColumnTemplate" runat="server"><span class="dmxSize">## FileSize ##</span></ComponentArt:ClientTemplate>
                        <ComponentArt:ClientTemplate ID="DownloadColumnTemplate" runat="server"><a href="javascript:dmxDownload('## EntryId ##')" class="dmxDownload" title="Download">&#8659;</a></ComponentArt:ClientTemplate>
                        <ComponentArt:ClientTemplate ID="DragTemplate" runat="server"><div class="dmxDrag">## Title ##</div></ComponentArt:ClientTemplate>
                    </ComponentArt:Grid>
                </ComponentArt:CallBack>
            </ComponentArt:SplitterPaneContent>
        </ComponentArt:SplitterLayout>
    </ComponentArt:Splitter>
    <ComponentArt:CallBack ID="ContextMenuCallBack" runat="server" OnCallback="ContextMenuCallBack_Callback" ClientEvents-OnCallbackComplete="dmxContextMenuLoaded">
        <ComponentArt:Menu ID="mnuContext" runat="server" ContextMenu="true" Orientation="Vertical" CssClass="dmxContextMenu" />
    </ComponentArt:CallBack>
    <ComponentArt:CallBack ID="CommandCallBack" runat="server" ClientEvents-OnCallbackComplete="dmxCommandDone" />
    <ComponentArt:CallBack ID="ViewCallBack" runat="server" ClientEvents-OnCallbackComplete="dmxViewLoaded" />
    <ComponentArt:Dialog ID="Dialog2" runat="server" Modal="true" AllowResize="false" CssClass="dialogDMX" HeaderCssClass="dialogHeaderCssClass" ContentCssClass="dialogContentCssClass" ModalMaskCssClass="modalMaskCssClass" Title="Search">
        <ComponentArt:TabStrip ID="TabStrip2" runat="server" MultiPageId="MultiPage2">
            <ComponentArt:TabStripTab ID="tabQuickSearch" runat="server" PageViewId="PageView0" />
            <ComponentArt:TabStripTab ID="tabRegularSearch" runat="server" PageViewId="PageView1" />
        </ComponentArt:TabStrip>
        <ComponentArt:MultiPage ID="MultiPage2" runat="server" CssClass="DMX_MultiPage">
            <ComponentArt:PageView ID="PageView0" runat="server">
                <p><asp:TextBox ID="txtQuickSearch" runat="server" Width="300" /></p>
                <asp:RadioButtonList ID="rblFields" runat="server" CssClass="Normal" RepeatDirection="Horizontal">
                    <asp:ListItem Value="core" Selected="True">Title, keywords and contents</asp:ListItem>
                    <asp:ListItem Value="all" resourcekey="optAllFields">All fields</asp:ListItem>
                </asp:RadioButtonList>
                <asp:RadioButtonList ID="rblScopeQ" runat="server" CssClass="Normal" RepeatDirection="Horizontal">
                    <asp:ListItem Value="folder" Selected="True" resourcekey="optScopeFolder">In the current folder</asp:ListItem>
                    <asp:ListItem Value="all" resourcekey="optScopeAll">Everywhere</asp:ListItem>
                </asp:RadioButtonList>
            </ComponentArt:PageView>
            <ComponentArt:PageView ID="PageView1" runat="server">
                <table class="dmxForm">
                    <tr>
                        <td class="SubHead"><dnn:LabelControl ID="plField" runat="server" ResourceKey="plField" /></td>
                        <td class="SubHead"><dnn:LabelControl ID="plSelection" runat="server" ResourceKey="plSelection" /></td>
                        <td class="SubHead"><dnn:LabelControl ID="plSearchString" runat="server" ResourceKey="plSearchString" /></td>
                        <td class="SubHead"><dnn:LabelControl ID="plExact" runat="server" ResourceKey="plExact" /></td>
                    </tr>
                    <tr>
                        <td><asp:DropDownList ID="dd1Field" runat="server" DataTextField="Text" DataValueField="Value" /></td>
                        <td>
                            <asp:DropDownList ID="dd1Selection" runat="server">
                                <asp:ListItem Value="All" resourcekey="All">all words</asp:ListItem>
                                <asp:ListItem Value="Any" resourcekey="Any">any word</asp:ListItem>
                                <asp:ListItem Value="Phrase" resourcekey="Phrase">the phrase</asp:ListItem>
                                <asp:ListItem Value="Without" resourcekey="Without">without</asp:ListItem>
                            </asp:DropDownList>
                        </td>
                        <td><asp:TextBox ID="txt1Search" runat="server" Width="200" /></td>
                        <td><asp:CheckBox ID="chk1Exact" runat="server" /></td>
                    </tr>
                    <tr>
                        <td><asp:DropDownList ID="dd2Field" runat="server" DataTextField="Text" DataValueField="Value" /></td>
                        <td>
                            <asp:DropDownList ID="dd2Selection" runat="server">
                                <asp:ListItem Value="All" resourcekey="All">all words</asp:ListItem>
                                <asp:ListItem Value="Any" resourcekey="Any">any word</asp:ListItem>
                                <asp:ListItem Value="Phrase" resourcekey="Phrase">the phrase</asp:ListItem>
                                <asp:ListItem Value="Without" resourcekey="Without">without</asp:ListItem>
                            </asp:DropDownList>
                        </td>
                        <td><asp:TextBox ID="txt2Search" runat="server" Width="200" /></td>
                        <td><asp:CheckBox ID="chk2Exact" runat="server" /></td>
                    </tr>
                    <tr>
                        <td><asp:DropDownList ID="dd3Field" runat="server" DataTextField="Text" DataValueField="Value" /></td>
                        <td>
                            <asp:DropDownList ID="dd3Selection" runat="server">
                                <asp:ListItem Value="All" resourcekey="All">all words</asp:ListItem>
                                <asp:ListItem Value="Any" resourcekey="Any">any word</asp:ListItem>
                                <asp:ListItem Value="Phrase" resourcekey="Phrase">the phrase</asp:ListItem>
                                <asp:ListItem Value="Without" resourcekey="Without">without</asp:ListItem>
                            </asp:DropDownList>
                        </td>
                        <td><asp:TextBox ID="txt3Search" runat="server" Width="200" /></td>
                        <td><asp:CheckBox ID="chk3Exact" runat="server" /></td>
                    </tr>
                    <tr>
                        <td><asp:DropDownList ID="dd4Field" runat="server" DataTextField="Text" DataValueField="Value" /></td>
                        <td>
                            <asp:DropDownList ID="dd4Selection" runat="server">
                                <asp:ListItem Value="All" resourcekey="All">all words</asp:ListItem>
                                <asp:ListItem Value="Any" resourcekey="Any">any word</asp:ListItem>
                                <asp:ListItem Value="Phrase" resourcekey="Phrase">the phrase</asp:ListItem>
                                <asp:ListItem Value="Without" resourcekey="Without">without</asp:ListItem>
                            </asp:DropDownList>
                        </td>
                        <td><asp:TextBox ID="txt4Search" runat="server" Width="200" /></td>
                        <td><asp:CheckBox ID="chk4Exact" runat="server" /></td>
                    </tr>
                    <tr>
                        <td class="SubHead"><dnn:LabelControl ID="plCombination" runat="server" ControlName="ddCombination" ResourceKey="plCombination" Suffix=":" /></td>
                        <td colspan="3">
                            <asp:DropDownList ID="ddCombination" runat="server">
                                <asp:ListItem Value="AND" resourcekey="AND">all rows must match</asp:ListItem>
                                <asp:ListItem Value="OR" resourcekey="OR">any row may match</asp:ListItem>
                            </asp:DropDownList>
                            <asp:CheckBox ID="chkAllVersions" runat="server" resourcekey="chkAllVersions" />
                        </td>
                    </tr>
                    <tr>
                        <td class="SubHead"><dnn:LabelControl ID="plScope" runat="server" ControlName="rblScope" ResourceKey="plScope" Suffix=":" /></td>
                        <td colspan="3">
                            <asp:RadioButtonList ID="rblScope" runat="server" CssClass="Normal" RepeatDirection="Horizontal">
                                <asp:ListItem Value="folder" Selected="True" resourcekey="optScopeFolder">In the current folder</asp:ListItem>
                                <asp:ListItem Value="all" resourcekey="optScopeAll">Everywhere</asp:ListItem>
                            </asp:RadioButtonList>
                        </td>
                    </tr>
                </table>
            </ComponentArt:PageView>
        </ComponentArt:MultiPage>
        <p class="dmxDialogButtons">
            <a href="javascript:dmxSearch()" class="CommandButton"><%= LocalizeString("cmdSearch") %></a>&nbsp;
            <a href="javascript:dmxCloseDialog('Dialog2')" class="CommandButton"><%= LocalizeString("cmdClose") %></a>
        </p>
    </ComponentArt:Dialog>
    <ComponentArt:Dialog ID="dlgFeedback" runat="server" Modal="true" CssClass="dialogDMX" HeaderCssClass="dialogHeaderCssClass" ContentCssClass="dialogContentCssClass" ModalMaskCssClass="modalMaskCssClass">
        <div id="divFeedbackForm" runat="server" class="dmxFeedback"></div>
        <p class="dmxDialogButtons"><a href="javascript:dmxCloseDialog('dlgFeedback')" class="CommandButton"><%= LocalizeString("cmdClose") %></a></p>
    </ComponentArt:Dialog>
    <asp:TextBox ID="hidStuff" runat="server" style="display:none" />
</div>
<script type="text/javascript">
    window.addEventListener('load', function () { dmxAjaxView({
        tree: '<%= TreeView1.ClientID %>', grid: '<%= Grid1.ClientID %>', stuff: '<%= hidStuff.ClientID %>',
        treeCallBack: '<%= TreeviewCallBack.ClientID %>', gridCallBack: '<%= GridCallBack.ClientID %>',
        menuCallBack: '<%= MenuCallBack.ClientID %>', contextMenuCallBack: '<%= ContextMenuCallBack.ClientID %>', contextMenu: '<%= mnuContext.ClientID %>',
        commandCallBack: '<%= CommandCallBack.ClientID %>', viewCallBack: '<%= ViewCallBack.ClientID %>',
        searchDialog: '<%= Dialog2.ClientID %>', feedbackDialog: '<%= dlgFeedback.ClientID %>', feedback: '<%= divFeedbackForm.ClientID %>',
        searchTabs: '<%= TabStrip2.ClientID %>', quickText: '<%= txtQuickSearch.ClientID %>', quickFields: '<%= rblFields.ClientID %>', quickScope: '<%= rblScopeQ.ClientID %>',
        combination: '<%= ddCombination.ClientID %>', allVersions: '<%= chkAllVersions.ClientID %>', scope: '<%= rblScope.ClientID %>',
        rows: [{ field: '<%= dd1Field.ClientID %>', selection: '<%= dd1Selection.ClientID %>', text: '<%= txt1Search.ClientID %>', exact: '<%= chk1Exact.ClientID %>' }, { field: '<%= dd2Field.ClientID %>', selection: '<%= dd2Selection.ClientID %>', text: '<%= txt2Search.ClientID %>', exact: '<%= chk2Exact.ClientID %>' }, { field: '<%= dd3Field.ClientID %>', selection: '<%= dd3Selection.ClientID %>', text: '<%= txt3Search.ClientID %>', exact: '<%= chk3Exact.ClientID %>' }, { field: '<%= dd4Field.ClientID %>', selection: '<%= dd4Selection.ClientID %>', text: '<%= txt4Search.ClientID %>', exact: '<%= chk4Exact.ClientID %>' }],
        baseUrl: '<%= BaseUrl %>', editUrl: '<%= EditUrl("DMXKEY") %>', downloadUrl: '<%= DownloadPath %>',
        portalId: <%= PortalId %>, tabId: <%= TabId %>, rootId: <%= RootId %>
    }); });
</script>
