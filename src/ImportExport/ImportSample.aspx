<%@ Page Language="C#" AutoEventWireup="false" Inherits="SyveVex.ImportSample" %>
<!DOCTYPE html>
<html>
<head><title>Import Sample</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
