<%@ Page Language="C#" AutoEventWireup="false" ValidateRequest="false" Inherits="SyveVex.PrintTmplEditor" %>
<%@ Register Assembly="iControls" Namespace="iControls" TagPrefix="ic" %>
<!DOCTYPE html>
<html>
<head><title>Print Templates</title></head>
<body>
<form id="Form1" runat="server">
<ic:iDropDownList ID="iddlTemplates" runat="server" SQLString="SELECT TemplateName, TemplateID FROM tblPrintTemplates ORDER BY TemplateName" />
<asp:Button ID="btnLoad" runat="server" Text="Load" /> <ic:ConfirmationButton ID="btnDel" runat="server" Text="Delete" />
<asp:Label ID="lblMsg" runat="server" CssClass="ErrMsg" /><br />
ID <asp:TextBox ID="txtTemplateID" runat="server" /> Name <asp:TextBox ID="txtTemplateName" runat="server" /><br />
<asp:TextBox ID="txtTemplateCode" runat="server" TextMode="MultiLine" Rows="20" Columns="100" /><br />
<asp:Button ID="btnUpdate" runat="server" Text="Save" />
</form>
</body>
</html>
