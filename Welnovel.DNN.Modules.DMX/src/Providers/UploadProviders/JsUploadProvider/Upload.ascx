<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Services.Upload.JsUploadProvider.Upload" %>
<div class="dmxJsUpload" data-moduleid="<%= ModuleId %>" data-entryid="<%= Query.EntryId %>" data-collectionid="<%= Query.CollectionId %>" data-multiple="<%= AllowMultiple.ToString().ToLower() %>"
     data-nextbutton="<%= NextButtonClientId %>" data-resources="<%= Server.HtmlEncode(SerializedResources()) %>">
    <input type="hidden" name="uploadid" class="dmxUploadId" value="" />
    <div class="dmxDropZone">
        <input type="file" class="dmxFileInput" <%= AllowMultiple ? "multiple=\"multiple\"" : "" %> />
    </div>
    <ul class="dmxUploadList"></ul>
</div>
