<%@ WebHandler Language="C#" Class="Examples.LibraryCalls" %>
