<%@ WebHandler Language="C#" Class="SyveVex.SlickGridDataExport" %>
