<%@ WebHandler Language="C#" Class="SyveVex.Proxy" %>
