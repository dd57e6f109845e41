<%@ WebHandler Language="C#" Class="SyveVex.ExportXLSX" %>
