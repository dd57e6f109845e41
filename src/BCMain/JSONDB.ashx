<%@ WebHandler Language="C#" Class="SyveVex.JSONDB" %>
