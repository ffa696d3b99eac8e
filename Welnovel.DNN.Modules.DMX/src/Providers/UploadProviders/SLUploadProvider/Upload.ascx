<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Services.Upload.SLUploadProvider.Upload" %>
<asp:TextBox ID="hidUploadedFiles" runat="server" style="display:none" />
