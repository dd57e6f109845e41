<%@ Page Language="C#" AutoEventWireup="false" Inherits="SyveVex.AnnoucePanel" %>
<!DOCTYPE html>
<html>
<head><title>Announcements</title></head>
<body>
<form id="Form1" runat="server">
<asp:Literal ID="litAnnouce" runat="server" Text="There are no announcements." />
</form>
</body>
</html>
