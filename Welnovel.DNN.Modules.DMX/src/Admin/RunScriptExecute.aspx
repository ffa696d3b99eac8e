<%@ Page AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Controls.Admin.RunScriptExecute" EnableViewState="false" %>
