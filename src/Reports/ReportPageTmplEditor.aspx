<%@ Page Language="C#" AutoEventWireup="false" ValidateRequest="false" Inherits="SyveVex.ReportPageTmplEditor" %>
<%@ Register Assembly="iControls" Namespace="iControls" TagPrefix="ic" %>
<!DOCTYPE html>
<html>
<head><title>Report Page Templates</title></head>
<body>
<form id="Form1" runat="server">
<ic:iDropDownList ID="iddlPageTmpls" runat="server" SQLString="SELECT Description, PageTemplateID FROM tblMainReportPageTmpl ORDER BY Description" />
<asp:Button ID="btnLoad" runat="server" Text="Load" /> <ic:ConfirmationButton ID="btnDel" runat="server" Text="Delete" />
<asp:Label ID="lblMsg" runat="server" CssClass="ErrMsg" /><br />
ID <asp:TextBox ID="txtPageTmplID" runat="server" /> Description <asp:TextBox ID="txtDescription" runat="server" /><br />
<asp:TextBox ID="txtIncHTML" runat="server" TextMode="MultiLine" Rows="10" Columns="100" /><br />
<asp:TextBox ID="txtIncCSS" runat="server" TextMode="MultiLine" Rows="10" Columns="100" /><br />
<asp:Button ID="btnUpdate" runat="server" Text="Save" />
</form>
</body>
</html>
