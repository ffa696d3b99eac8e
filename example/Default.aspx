<%@ Page AutoEventWireup="false" Inherits="DotNetNuke.Framework.DefaultPage" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Example</title>
</head>
<body>
    <form id="Form" runat="server">
        <asp:PlaceHolder ID="ContentPane" runat="server" />
    </form>
</body>
</html>
