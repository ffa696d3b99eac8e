<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Controls.Editors.TextEditor" %>
<asp:TextBox ID="txtContent" runat="server" TextMode="MultiLine" Rows="20" Width="100%" CssClass="NormalTextBox" />
