<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Services.Storage.SqlStorageProvider.Settings" %>
<p class="Normal"><%= LocalizeString("lblNoSettings") %></p>
