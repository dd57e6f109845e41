<%@ Page Language="C#" AutoEventWireup="false" Inherits="SyveVex.ReportCrystal" %>
<%@ Register Assembly="CrystalDecisions.Web" Namespace="CrystalDecisions.Web" TagPrefix="CR" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Report</title></head>
<body>
<form id="form1" runat="server">
<CR:CrystalReportViewer ID="CrystalReportViewer1" runat="server" />
</form>
</body>
</html>
