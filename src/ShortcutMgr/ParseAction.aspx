<%@ Page Language="C#" AutoEventWireup="false" Inherits="SyveVex.ParseAction" %>
<!DOCTYPE html>
<html>
<head><title>Shortcut</title></head>
<body><asp:Label ID="lblMsg" runat="server" CssClass="ErrMsg" /></body>
</html>
