<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Services.Upload.RadUploadProvider.Upload" %>
<%@ Register TagPrefix="dnnweb" Namespace="DotNetNuke.Web.UI.WebControls" Assembly="DotNetNuke" %>
<dnnweb:DnnProgressManager ID="ctlProgressManager" runat="server" />
<dnnweb:DnnAsyncUpload ID="ctlUpload" runat="server" />
<dnnweb:DnnProgressArea ID="ctlProgress" runat="server" />
