<%@ Page Language="C#" AutoEventWireup="false" Inherits="SyveVex.Desktop" %>
<%@ Register Assembly="PetersDatePackage" Namespace="PeterBlum.PetersDatePackage" TagPrefix="PDP" %>
<%@ Register Assembly="IGWebAppSecure" Namespace="IGWebAppSecure" TagPrefix="IGS" %>
<!DOCTYPE html>
<html>
<head><title>Desktop</title></head>
<body>
<form id="Form1" runat="server">
<input type="hidden" id="InfoID" runat="server" />
<%-- Popups reload the lists with __doPostBack('ReloadSchd'|'ReloadTasks',''): this hidden link makes the page render __doPostBack. --%>
<asp:LinkButton ID="lnkPostBack" runat="server" Style="display:none" />
<div id="divWelcome" runat="server" class="DskWelcome"><asp:Literal ID="litWelcome" runat="server" /><asp:Literal ID="litLastLogin" runat="server" /></div>
<div class="DskQuote"><asp:Literal ID="litRandomShard" runat="server" /></div>
<div id="DesktopLeft" runat="server" class="DskLeft">
  <div id="divCalendar" runat="server" class="DskTp">
    <PDP:CS_Calendar ID="MyCalendar" runat="server" CssClass="CSCCalendar" xSpecialDatesControlID="SDRush" />
    <PDP:SpecialDates ID="SDRush" runat="server" />
  </div>
  <div id="divEvent" runat="server" class="DskTp">
    <IGS:RedirectLinkButton ID="rlbtnEvents" runat="server" CssClass="DskTpTitle" PostBackUrl="~/iContact/Calendar/Calendar.aspx">Coming events</IGS:RedirectLinkButton>
    <asp:Literal ID="litEvents" runat="server" />
  </div>
  <div id="divTask" runat="server" class="DskTp">
    <IGS:RedirectLinkButton ID="rlbtnTask" runat="server" CssClass="DskTpTitle" PostBackUrl="~/iContact/Calendar/Calendar.aspx">Tasks</IGS:RedirectLinkButton>
    <asp:Literal ID="litTasks" runat="server" />
  </div>
  <div id="divShortcut" runat="server" class="DskTp"><span class="DskTpTitle">Shortcuts</span><asp:Literal ID="litShortcuts" runat="server" /></div>
  <div id="divSales" runat="server" class="DskTp">
    <IGS:RedirectLinkButton ID="rlbtnSales" runat="server" CssClass="DskTpTitle" PostBackUrl="~/iPJT/Sales.aspx">Sales</IGS:RedirectLinkButton>
    <asp:Literal ID="litSales" runat="server" />
  </div>
  <div id="divProjects" runat="server" class="DskTp">
    <IGS:RedirectLinkButton ID="rlbtnProjs" runat="server" CssClass="DskTpTitle" PostBackUrl="~/iPJT/Projects.aspx">Projects</IGS:RedirectLinkButton>
    <asp:Literal ID="litPrj" runat="server" />
  </div>
</div>
<div id="divContacts" runat="server" class="DskContacts">
  <IGS:RedirectLinkButton ID="rlbtnContacts" runat="server" CssClass="DskTpTitle" PostBackUrl="~/iContact/Contacts/Contacts.aspx">Contacts</IGS:RedirectLinkButton>
  <iframe id="iFRMContacts" runat="server" src="iContact/Contacts/Contacts.aspx" frameborder="0"></iframe>
</div>
<iframe id="DesktopMain" runat="server" name="DesktopMain" frameborder="0"></iframe>
</form>
</body>
</html>
