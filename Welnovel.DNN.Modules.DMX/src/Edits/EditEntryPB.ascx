<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Edits.EditEntryPB" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="dmx" Namespace="Welnovel.DNN.Modules.DMX.UI.WebControls" Assembly="Welnovel.DNN.Modules.DMX" %>
<%@ Register TagPrefix="dmxsec" Namespace="Welnovel.DNN.Modules.DMX.Security.Controls" Assembly="Welnovel.DNN.Modules.DMX.Core" %>
<%@ Register TagPrefix="dmx" TagName="ItemCreate" Src="~/DesktopModules/Welnovel/DMX/Controls/ItemCreate.ascx" %>
<%@ Register TagPrefix="dmx" TagName="EditCoreMetaData" Src="~/DesktopModules/Welnovel/DMX/Controls/EditCoreMetaData.ascx" %>
<%@ Register TagPrefix="dmx" TagName="CustomAttributes" Src="~/DesktopModules/Welnovel/DMX/Controls/CustomAttributes.ascx" %>
<%@ Register TagPrefix="dmx" TagName="EditCategories" Src="~/DesktopModules/Welnovel/DMX/Controls/EditCategories.ascx" %>
<h2><asp:Label ID="lblTitle" runat="server" /></h2>
<asp:Label ID="lblErrorMsg" runat="server" CssClass="NormalRed" />
<div id="divUpload" runat="server" class="dmxEditSection">
    <dmx:ItemCreate ID="ctlUpload" runat="server" />
</div>
<dnn:SectionHeadControl ID="dshCoreMetaData" runat="server" Section="divCoreMetaData" IncludeRule="true" IsExpanded="true" />
<div id="divCoreMetaData" runat="server" class="dmxEditSection">
    <dmx:EditCoreMetaData ID="ctlCoreMetaData" runat="server" />
</div>
<dnn:SectionHeadControl ID="dshCustomAttributes" runat="server" Section="divCustomAttributes" IncludeRule="true" IsExpanded="true" />
<div id="divCustomAttributes" runat="server" class="dmxEditSection">
    <dmx:CustomAttributes ID="ctlCustomAttributes" runat="server" />
</div>
<dnn:SectionHeadControl ID="dshPermissions" runat="server" Section="divPermissions" IncludeRule="true" IsExpanded="true" />
<div id="divPermissions" runat="server" class="dmxEditSection">
    <dmxsec:EntryPermissionsGrid ID="ctlPermissions" runat="server" />
</div>
<dnn:SectionHeadControl ID="dshCategories" runat="server" Section="divCategories" IncludeRule="true" IsExpanded="true" />
<div id="divCategories" runat="server" class="dmxEditSection">
    <dmx:EditCategories ID="ctlCategories" runat="server" />
</div>
<p>
    <asp:LinkButton ID="cmdNext" runat="server" CssClass="CommandButton" resourcekey="cmdNext" />&nbsp;
    <asp:LinkButton ID="cmdUpdate" runat="server" CssClass="CommandButton" resourcekey="cmdUpdate" />&nbsp;
    <asp:LinkButton ID="cmdCancel" runat="server" CssClass="CommandButton" resourcekey="cmdCancel" CausesValidation="false" />
</p>
