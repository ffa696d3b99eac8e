<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Services.Upload.AspnetUploadProvider.Upload" %>
<p><asp:FileUpload ID="ctlUpload" runat="server" /></p>
<p><asp:Label ID="lblErrorMessage" runat="server" CssClass="NormalRed" /></p>
