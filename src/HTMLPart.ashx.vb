Option Explicit On


Imports System.Web
Imports System.Web.SessionState

''' <summary>
''' Serves a web part's HTMLPart parameter as an HTML page after the shared web part preprocessing.
''' </summary>
Public Class HTMLPart
    Implements System.Web.IHttpHandler, System.Web.SessionState.IReadOnlySessionState

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        On Error GoTo L0
        Dim SecEnv As Object = Nothing
        ' When PreprocessWebPart returns False, the handler stops and writes nothing further
        ' itself.
        If Not PreprocessWebPart(context, SecEnv, True, False, False) Then Return
        context.Response.ContentType = "text/html"
        context.Response.AppendHeader("charset", "UTF-8")
        context.Response.Write(WebPartParam(context, "HTMLPart"))
        Return
' Errors are logged and answered with a JSON internal-error result through SendJSON.
L0:
        modMain.ModuleLog("Error in BCMain.HTMLPart.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotify, False, False)
        modJSON.SendJSON(ResultCodes.InternalErr, "AJAX Error-Please retry. If this happens again, please inform support.", "", False, True)
    End Sub

    ''' <summary>
    ''' True lets ASP.NET reuse one instance across requests; the class holds no fields.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

End Class
