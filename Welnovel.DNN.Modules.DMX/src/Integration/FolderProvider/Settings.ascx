<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Integration.FolderProvider.Settings" %>
