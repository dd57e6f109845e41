<%@ Page Language="C#" AutoEventWireup="false" Inherits="SyveVex.ImportDetails" %>
<%@ Register Assembly="iControls" Namespace="iControls" TagPrefix="ic" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head><title>Import Details</title><ic:SkinResource ID="sr1" runat="server" /></head>
<body>
<form id="form1" runat="server">
<telerik:RadStyleSheetManager ID="RadStyleSheetManager1" runat="server" />
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
<h2><asp:Label ID="lblImportTitle" runat="server" /></h2>
<asp:RadioButtonList ID="rblShow" runat="server" AutoPostBack="true" RepeatDirection="Horizontal">
  <asp:ListItem Text="Import Errors only" Value="ERR" Selected="True" />
  <asp:ListItem Text="Successful Import only" Value="OK" />
  <asp:ListItem Text="All rows" Value="ALL" />
</asp:RadioButtonList>
<asp:Label ID="lblError" runat="server" ForeColor="Red" />
<asp:Panel ID="pnlPaging" runat="server">
  <asp:LinkButton ID="FirstPage" runat="server" Text="&lt;&lt;" /> <asp:LinkButton ID="PrevPage" runat="server" Text="&lt;" />
  Page <asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="true" /> <asp:Label ID="lblTotalPages" runat="server" />
  <asp:LinkButton ID="NextPage" runat="server" Text="&gt;" /> <asp:LinkButton ID="LastPage" runat="server" Text="&gt;&gt;" />
  <asp:Label ID="lblResultCount" runat="server" />
</asp:Panel>
<asp:LinkButton ID="lnkExport" runat="server" Text="Export to Excel" />
<asp:DataGrid ID="dgImport" runat="server" />
</form>
</body>
</html>
