<%@ Page Language="C#" AutoEventWireup="false" Inherits="SyveVex.ReportHome" %>
<!DOCTYPE html>
<html>
<head><title>Reports</title></head>
<body>
<form id="Form1" runat="server">
<asp:Literal ID="litReportShortcuts" runat="server" />
</form>
</body>
</html>
