<%@ WebHandler Language="C#" Class="SyveVex.HTMLPart" %>
