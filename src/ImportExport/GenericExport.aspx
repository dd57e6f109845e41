<%@ Page Language="C#" AutoEventWireup="false" Inherits="SyveVex.GenericExport" %>
<%@ Register Assembly="iControls" Namespace="iControls" TagPrefix="ic" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>Export Manager</title><ic:SkinResource ID="sr1" runat="server" /></head>
<body>
<form id="form1" runat="server">
<h2><asp:Label ID="lblExportTitle" runat="server" /></h2>
<div id="divExportTbl" runat="server">
  <asp:GridView ID="GridView1" runat="server" EmptyDataText="No exports set up for these modules.">
    <Columns>
      <asp:TemplateField><ItemTemplate><asp:LinkButton runat="server" Text="Export" CommandName="Exp" CommandArgument='<%# Eval("ExportID") %>' /></ItemTemplate></asp:TemplateField>
    </Columns>
  </asp:GridView>
</div>
</form>
</body>
</html>
