<%@ Page Language="C#" AutoEventWireup="false" Inherits="SyveVex.GenericImport" %>
<%@ Register Assembly="iControls" Namespace="iControls" TagPrefix="ic" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>Import Manager</title><ic:SkinResource ID="sr1" runat="server" /></head>
<body>
<form id="form1" runat="server">
<telerik:RadStyleSheetManager ID="RadStyleSheetManager1" runat="server" />
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
<telerik:RadProgressManager ID="RadProgressManager1" runat="server" />
<h2><asp:Label ID="lblImportTitle" runat="server" /></h2>
<span id="spnMsg" runat="server"><asp:Label ID="lblMessage" runat="server" /></span>
<div id="divMain" runat="server">
  <telerik:RadUpload ID="ruItems" runat="server" />
  <telerik:RadProgressArea ID="RadProgressArea1" runat="server" />
  <ic:SingleClickButton ID="btnUpload" runat="server" Text="Upload and import" />
</div>
<ul><asp:Label ID="lblError" runat="server" ForeColor="Red" /></ul>
<div id="divImportTbl" runat="server">
  <asp:GridView ID="GridView1" runat="server" AutoGenerateColumns="false" EmptyDataText="No imports set up for these modules.">
    <Columns>
      <asp:BoundField DataField="Module" HeaderText="Module" />
      <asp:BoundField DataField="ImportDescription" HeaderText="Import" />
      <asp:BoundField DataField="ImportStatus" HeaderText="Status" />
      <asp:BoundField DataField="StartTime" HeaderText="Started" />
      <asp:BoundField DataField="EndTime" HeaderText="Ended" />
      <asp:BoundField DataField="ResultMsg" HeaderText="Result" />
      <asp:BoundField DataField="ImportedBy" HeaderText="By" />
      <asp:HyperLinkField Text="Details" DataNavigateUrlFields="ImportID,ImportRunID" DataNavigateUrlFormatString="ImportDetails.aspx?ImpID={0}&amp;ImpRunID={1}" />
      <asp:HyperLinkField Text="Sample file" DataNavigateUrlFields="ImportID" DataNavigateUrlFormatString="ImportSample.aspx?ImpID={0}" />
      <asp:HyperLinkField HeaderText="Admin" Text="Table template" DataNavigateUrlFields="ImportID" DataNavigateUrlFormatString="ImportSample.aspx?ImpID={0}&amp;AdminFormat=1" />
    </Columns>
  </asp:GridView>
</div>
</form>
</body>
</html>
