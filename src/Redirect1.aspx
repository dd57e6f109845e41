<%@ Page Language="C#" AutoEventWireup="false" Inherits="SyveVex.Redirect1" %>
<!DOCTYPE html>
<html>
<head><title>Redirect</title></head>
<body>
<form id="form1" runat="server">
<asp:Label ID="lblMsg" runat="server" />
</form>
</body>
</html>
