<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.UI.WebControls.CustomAttributes" %>
