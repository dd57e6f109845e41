<%@ WebHandler Language="C#" Class="SyveVex.GetWebPartDefn" %>
