<%@ Page Language="C#" AutoEventWireup="false" Inherits="SyveVex.TestReport" %>
<%@ Register Assembly="iControls" Namespace="iControls" TagPrefix="ic" %>
<!DOCTYPE html>
<html>
<head><title>Test Report</title></head>
<body>
<form id="Form1" runat="server">
<asp:Label ID="lblMsg" runat="server" CssClass="ErrMsg" /><br />
Report <ic:iDropDownList ID="iddlReports" runat="server" SQLString="SELECT ReportName, ReportID FROM tblMainReports ORDER BY ReportName" /><br />
Page template <ic:iDropDownList ID="iddlPageTmpls" runat="server" SQLString="SELECT PageTemplateID, PageTemplateID FROM tblMainReportPageTmpl ORDER BY PageTemplateID" /><br />
Connection <asp:TextBox ID="txtCnn" runat="server" Columns="80" /><br />
P1 <asp:TextBox ID="txtP1" runat="server" /> P2 <asp:TextBox ID="txtP2" runat="server" /> P3 <asp:TextBox ID="txtP3" runat="server" /><br />
<asp:CheckBox ID="chkImp" runat="server" Text="Impersonate" /><br />
<asp:Button ID="btnHTML" runat="server" Text="HTML" /> <asp:Button ID="btnPDF" runat="server" Text="PDF" />
</form>
</body>
</html>
