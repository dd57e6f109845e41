<%@ WebHandler Language="C#" Class="SyveVex.JSONDB_CrystalDashXML" %>
