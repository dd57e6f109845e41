<%@ Application Language="C#" Inherits="SyveVex.Global_asax" %>
