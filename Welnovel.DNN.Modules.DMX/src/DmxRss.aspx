<%@ Page AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.DmxRss" EnableViewState="false" ContentType="text/xml" %>
