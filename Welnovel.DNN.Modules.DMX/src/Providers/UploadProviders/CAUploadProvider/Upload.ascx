<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Services.Upload.CAUploadProvider.Upload" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<div class="dmxCAUpload">
    <ComponentArt:Upload ID="ctlUpload" runat="server" CssClass="dmxCAUploadFiles">
        <ComponentArt:ClientTemplate ID="FileInputTemplate" runat="server">## FileName ##</ComponentArt:ClientTemplate>
        <ComponentArt:ClientTemplate ID="ProgressTemplate" runat="server">## Progress ##</ComponentArt:ClientTemplate>
        <ComponentArt:ClientTemplate ID="CompletedTemplate" runat="server">## FileName ##</ComponentArt:ClientTemplate>
    </ComponentArt:Upload>
    <p><button type="button" class="dmxCAUploadStart" onclick="dmxCAUploadStart('<%= NextButtonClientId %>')"><%= LocalizeString("cmdUpload") %></button></p>
    <ComponentArt:Dialog ID="UploadDialog" runat="server" Modal="true" Title="Upload">
        <ComponentArt:ClientTemplate ID="UploadContent" runat="server"><div class="dmxCAUploadProgress"></div></ComponentArt:ClientTemplate>
    </ComponentArt:Dialog>
</div>
