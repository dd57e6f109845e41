<%@ WebHandler Language="C#" Class="SyveVex.TabDAV" %>
