<%@ Page AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Controls.Admin.ImportExecute" EnableViewState="false" %>
