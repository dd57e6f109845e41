<%@ Page Language="C#" AutoEventWireup="false" ValidateRequest="false" Inherits="SyveVex.ReportEditor" %>
<%@ Register Assembly="iControls" Namespace="iControls" TagPrefix="ic" %>
<!DOCTYPE html>
<html>
<head><title>Report Editor</title></head>
<body>
<form id="Form1" runat="server">
<ic:iDropDownList ID="iddlReports" runat="server" SQLString="SELECT ReportID, ReportID FROM tblMainReports ORDER BY ReportID" />
<asp:Button ID="btnLoad" runat="server" Text="Load" /> <ic:ConfirmationButton ID="btnDel" runat="server" Text="Delete" />
<asp:Label ID="lblMsg" runat="server" CssClass="ErrMsg" /><br />
ID <asp:TextBox ID="txtReportID" runat="server" />
<asp:RadioButtonList ID="rblReportType" runat="server" RepeatDirection="Horizontal">
  <asp:ListItem Value="Default" /><asp:ListItem Value="Crystal" /><asp:ListItem Value="URL" />
</asp:RadioButtonList>
Category <ic:iDropDownList ID="iddlDispCat" runat="server" SQLString="SELECT CategoryName, Category FROM tblMainReportCategories ORDER BY CategoryOrder, CategoryName" /><br />
Name <asp:TextBox ID="txtReportName" runat="server" /> Description <asp:TextBox ID="txtDescription" runat="server" /> Order <asp:TextBox ID="txtDispOrder" runat="server" /><br />
Parameters <asp:TextBox ID="txtParams" runat="server" /> Popup <asp:TextBox ID="txtPopupParams" runat="server" /> Target <asp:TextBox ID="txtTarget" runat="server" /><br />
Template <ic:iDropDownList ID="iddlTemplates" runat="server" SQLString="SELECT TemplateName, TemplateID FROM tblPrintTemplates ORDER BY TemplateName" />
Paper <ic:iDropDownList ID="iddlPaper" runat="server" SQLString="SELECT PaperName, PaperID FROM tblPrintPapers ORDER BY PaperID" />
<asp:CheckBox ID="chkLandscape" runat="server" Text="Landscape" /> Scale <asp:TextBox ID="txtScale" runat="server" /><br />
<asp:TextBox ID="txtReportHTML" runat="server" TextMode="MultiLine" Rows="20" Columns="100" /><br />
<asp:Button ID="btnUpdate" runat="server" Text="Save" />
</form>
</body>
</html>
