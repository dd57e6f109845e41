Imports System.Web

Imports SyveVex.modData
Public Class TabDAV : Implements IHttpHandler

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' The stored procedure resolves RootID and ID from the query string into a URL path,
        ' returned through an output parameter. The trailing SELECT exposes that parameter as the
        ' scalar result, and null becomes an empty string.
        Dim ReqURL As String = NZStr(ExecSQLScalar("DECLARE @URLPath nvarchar(max); EXEC [dbo].[spFM2_EXTModule_GetURLPath] " & SQLQuotes(context.Request.QueryString("RootID"), DBType.DBString) & ", " & SQLQuotes(context.Request.QueryString("ID"), DBType.DBStringN) & ", @URLPath OUTPUT; SELECT @URLPath AS URLPath;", 240, False, ""), "")
        If Len(ReqURL) > 0 Then
            ' The path is redirected to relative to the parent folder, and True ends the response.
            context.Response.Redirect("../" & ReqURL, True)
        Else
            context.Response.ContentType = "text/plain"
            context.Response.Write("An error occurred - please check with your administrator")
        End If
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
