<%@ Page Language="C#" AutoEventWireup="false" ValidateRequest="false" Inherits="SyveVex.PrintRequest" %>
<%@ Register Assembly="iControls" Namespace="iControls" TagPrefix="ic" %>
<!DOCTYPE html>
<html>
<head><title>Print Request</title></head>
<body>
<form id="Form1" runat="server">
<asp:Label ID="lblMsg" runat="server" CssClass="ErrMsg" /><br />
<asp:Label ID="Label1" runat="server" Text="Paper" /> <ic:iDropDownList ID="iddlPaper" runat="server" SQLString="SELECT PaperName, PaperID FROM tblPrintPapers ORDER BY PaperID" />
<asp:CheckBox ID="chkLand" runat="server" Text="Landscape" /> <asp:CheckBox ID="chkImp" runat="server" Text="Impersonate" /><br />
<asp:Label ID="Label2" runat="server" Text="Template" /> <ic:iDropDownList ID="iddlTemplates" runat="server" SQLString="SELECT TemplateName, TemplateID FROM tblPrintTemplates ORDER BY TemplateName" /><br />
<asp:Label ID="Label3" runat="server" Text="Page HTML / CSS" /> <asp:TextBox ID="txtIncHTML" runat="server" /> <asp:TextBox ID="txtIncCSS" runat="server" /><br />
URL <asp:TextBox ID="txtURL" runat="server" Columns="80" /> <asp:Button ID="Button1" runat="server" Text="Print URL" /><br />
<asp:Label ID="Label5" runat="server" Text="HTML" /><br />
<asp:TextBox ID="txtHTML" runat="server" TextMode="MultiLine" Rows="10" Columns="100" /><br />
<asp:Button ID="Button2" runat="server" Text="Print HTML" />
</form>
</body>
</html>
