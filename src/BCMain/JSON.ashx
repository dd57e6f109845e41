<%@ WebHandler Language="C#" Class="SyveVex.JSON" %>
