<%@ Page Language="C#" AutoEventWireup="false" Inherits="SyveVex.GenReport" %>
