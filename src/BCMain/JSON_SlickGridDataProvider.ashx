<%@ WebHandler Language="C#" Class="SyveVex.JSON_SlickGridDataProvider" %>
