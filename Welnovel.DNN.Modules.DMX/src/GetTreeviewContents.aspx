<%@ Page AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.GetTreeviewContents" EnableViewState="false" %>
