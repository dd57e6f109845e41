<%@ Page Language="C#" AutoEventWireup="false" Inherits="SyveVex.DataExport" %>
<%@ Register Assembly="iControls" Namespace="iControls" TagPrefix="ic" %>
<!DOCTYPE html>
<html>
<head><title>Data Export</title></head>
<body>
<form id="Form1" runat="server">
<asp:Label ID="Label1" runat="server" Text="Export" /> <ic:iDropDownList ID="ddlListViews" runat="server" />
<asp:Label ID="Label2" runat="server" Text="Format" />
<asp:DropDownList ID="ddlFormat" runat="server"><asp:ListItem Text="Excel" Value="xls" /><asp:ListItem Text="CSV" Value="csv" /></asp:DropDownList>
<asp:Button ID="btnExport" runat="server" Text="Export" />
</form>
</body>
</html>
