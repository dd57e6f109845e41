Option Explicit On
Imports System.Web
Imports System.Web.SessionState
Imports System.Text

''' <summary>
''' Builds a downloadable XML definition of one stored web part and serves it as a file attachment.
''' It holds only read-only session access and keeps no per-request state in fields.
''' </summary>
Public Class GetWebPartDefn
    Implements System.Web.IHttpHandler, IReadOnlySessionState
    ''' <summary>
    ''' Shared header for every generated definition: the XML declaration plus a comment listing
    ''' each attribute and element a definition may carry, so the downloaded file documents itself.
    ''' GenWPDefn puts this in front of the WebPart element in all five branches.
    ''' </summary>
    Private WebPartXMLStart As String = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf &
        "<!--" & vbCrLf &
        "Attributes" & vbCrLf &
        "  WPType Values: Handler URL/Exec SQL/Export SQL/SlickGrid" & vbCrLf &
        "  AllowedExternalDomains: | separated for multiple domains" & vbCrLf &
        "  ReqSecret: 1 if secret key is required" & vbCrLf &
        "  LogType: 1 if request is to be logged" & vbCrLf &
        "  CacheDurationS: Number of seconds to cache request" & vbCrLf &
        "  CacheOnParams: Key to use for caching {{Params}} may be used" & vbCrLf &
        "  ExportFilename: Filename for export (.xslx)" & vbCrLf &
        "  ExportSheetnames: Exporting to .xslx, | separated sheet names" & vbCrLf &
        "  ExportReportCategory: tblMainReports.DisplayCategory" & vbCrLf &
        "  ExportReportName: tblMainReports.ReportName" & vbCrLf &
        "  ExportReportDescription: tblMainReports.Description" & vbCrLf &
        "  ExportReportDispOrder: tblMainReports.DispOrder" & vbCrLf &
        "  SecGroupNames: | separated list of sec groups to allow access" & vbCrLf &
        "Elements" & vbCrLf &
        "  HandlerURL: URL to handle incoming request (used by WPType=""Handler URL"")" & vbCrLf &
        "  SGAction Values: GetData/AddRow/UpdRow/UpdRowFld/DelRow/Custom/Export (used by WPType=""SlickGrid"")" & vbCrLf &
        "  SQL: SQL Query to run (used by WPType=""Exec SQL"" OR WPType=""SlickGrid"")" & vbCrLf &
        "  SQLAsyncKey: For running long queries w Event Service" & vbCrLf &
        "  UsageRemarks: API instructions for use" & vbCrLf &
        "-->"
    ''' <summary>
    ''' Writes the definition for the WebPartID request parameter as a UTF-8 attachment. When
    ''' GenWPDefn returns an empty string, which happens for a blank ID or an ID with no matching
    ''' row, it writes a "not found" message instead.
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As HttpContext) _
        Implements IHttpHandler.ProcessRequest
        ' Any runtime error, including a failed database call inside GenWPDefn, jumps to L0, which
        ' logs it and writes an error text instead of the definition.
        On Error GoTo L0
        context.Response.Clear()
        context.Response.ContentType = "text/plain"
        context.Response.ContentEncoding = System.Text.Encoding.UTF8
        ' NoCache keeps clients and proxies from reusing an older definition after the stored part
        ' changes.
        context.Response.Cache.SetCacheability(HttpCacheability.NoCache)

        ' A missing parameter becomes an empty string, which GenWPDefn rejects at once.
        Dim WebPartID As String = NZStr(context.Request.Params("WebPartID"), "")
        Dim WPDefnXML As String = GenWPDefn(WebPartID)
        If Len(WPDefnXML) > 0 Then
            Dim binResponse() As Byte

            Dim downloadFilename As String = WebPartID & ".webpart.xml"
            ' The filename* form with percent-encoding lets IDs containing spaces or non-ASCII
            ' characters survive in the header; for example the ID "Sales Q1" downloads as "Sales
            ' Q1.webpart.xml".
            context.Response.AddHeader("Content-Disposition", "attachment;filename*=UTF-8''" & Uri.EscapeDataString(downloadFilename))
            Dim UTFEnc As New System.Text.UTF8Encoding
            ' Encoding to bytes and using BinaryWrite sends exactly the UTF-8 form declared in the
            ' XML header; GetBytes adds no byte-order mark.
            binResponse = UTFEnc.GetBytes(WPDefnXML)
            context.Response.BinaryWrite(binResponse)
        Else
            ' No Content-Disposition header is added on this path, so the message is shown inline
            ' rather than downloaded as a file.
            context.Response.Write(WebPartID & " not found.")
        End If
        Exit Sub
L0:
        ' Logs at ErrorNotify severity with the VB error number and description, then tells the
        ' caller that the errors were logged.
        ModuleLog("Err " & Err.Number & " in GetWebPartDefn.ashx ProcessRequest:" & Err.Description, SeverityLvl.ErrorNotify, False, False)
        context.Response.Write("Error - " & WebPartID & " not found. Errors have been logged.")
        ' Ends the response so nothing is sent after the error text.
        context.Response.End()
    End Sub

    ''' <summary>
    ''' Looks up one row of tblSecWebParts and turns it into a WebPart XML document. The WPType, and
    ''' which fields are filled, are chosen by the prefix of the stored handler URL, whose
    ''' query-string parameters supply the SQL, action, async key, file name and sheet names.
    ''' Returns an empty string for a blank ID or when no row matches.
    ''' </summary>
    Friend Function GenWPDefn(ByVal WebPartID As String) As String
        If Len(WebPartID) <= 0 Then Return ""
        Dim dt As DataTable = Nothing
        ' ReqSecret is computed in SQL as 1 or 0, so only whether a secret key exists reaches the
        ' XML, never the key itself. Security group names come from a database function keyed by
        ' the part's ID.
        Dim sql As String = "SELECT WebPartID, HandlerURL, AllowedExternalDomains" &
            ", CASE WHEN LEN(ReqSecretKey)>0 THEN 1 ELSE 0 END AS ReqSecret" &
            ", CacheDurationS, CacheOnParams, LogType, UsageRemarks, dbo.fnSec_GetWebPartSecGroups(WebPartID) AS SecGroupNames" &
            " FROM tblSecWebParts WHERE WebPartID=" & SQLQuotes(WebPartID, DBType.DBStringN)
        ' A result of zero or less from ExecSQLDR is treated as no row, so the caller reports the
        ' part as not found.
        If (ExecSQLDR(sql, dt, 240, False, "") <= 0) Then
            Return ""
        End If

        ' Only the first returned row is used.
        Dim dr As DataRow = dt.Rows(0)
        ' Replaces the caller's ID with the stored value, which is what GetExportReportDetails
        ' later matches against ReportSrc.
        WebPartID = NZStr(dr("WebPartID"), "")
        Dim HandlerURL As String = NZStr(dr("HandlerURL"), "")
        ' Parses everything after the first question mark. When the URL has no "?", InStr gives 0
        ' and Mid starts at 1, so the whole URL is parsed. For example, "/x.ashx" yields a single
        ' key "/x.ashx" with no value, so each lookup below falls back to an empty string.
        Dim HandlerURLParams As Collections.Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Mid(HandlerURL, InStr(HandlerURL, "?") + 1))
        Dim WebPartXML As String = ""
        ' Each branch tests for a case-insensitive prefix match (InStr = 1) that includes the
        ' trailing "?". A handler path that appears later in the URL, or has no query string,
        ' falls through to the generic Handler URL branch.
        If (InStr(HandlerURL, "/BCMain/JSONDB.ashx?", CompareMethod.Text) = 1 OrElse InStr(HandlerURL, "/Security/JSONDB.ashx?", CompareMethod.Text) = 1) Then
            ' PartSQL takes priority; Action is used only when PartSQL is empty or absent.
            Dim sqlQuery As String = NZStr(HandlerURLParams("PartSQL"), "")
            If (Len(sqlQuery) = 0) Then
                sqlQuery = NZStr(HandlerURLParams("Action"), "")
            End If
            ' Exec SQL form: HandlerURL stays empty because the SQL element, plus the AsyncKey
            ' parameter as SQLAsyncKey, carries what the handler needs. Attribute values pass
            ' through SecurityElement.Escape so quotes and angle brackets cannot break the
            ' attribute markup.
            WebPartXML = WebPartXMLStart & vbCrLf &
                "<WebPart WPType=""Exec SQL"" AllowedExternalDomains=""" & System.Security.SecurityElement.Escape(NZStr(dr("AllowedExternalDomains"), "")) &
                             """ ReqSecret=""" & NZStr(dr("ReqSecret"), "") &
                             """ LogType=""" & System.Security.SecurityElement.Escape(NZStr(dr("LogType"), "")) &
                             """ CacheDurationS=""" & NZStr(dr("CacheDurationS"), "") &
                             """ CacheOnParams=""" & System.Security.SecurityElement.Escape(NZStr(dr("CacheOnParams"), "")) &
                             """ SecGroupNames=""" & System.Security.SecurityElement.Escape(NZStr(dr("SecGroupNames"), "")) & """>" & vbCrLf &
                "	<HandlerURL><![CDATA[]]></HandlerURL>" & vbCrLf &
                "	<SGAction></SGAction>" & vbCrLf &
                "	<SQL><![CDATA[" & sqlQuery & "]]></SQL>" & vbCrLf &
                "	<SQLAsyncKey>" & NZStr(HandlerURLParams("AsyncKey"), "") & "</SQLAsyncKey>" & vbCrLf &
                "	<UsageRemarks><![CDATA[" & NZStr(dr("UsageRemarks"), "") & "]]></UsageRemarks>" & vbCrLf &
                "</WebPart>"
        ElseIf (InStr(HandlerURL, "/BCMain/JSON_SlickGridDataProvider.ashx?", CompareMethod.Text) = 1) Then
            ' SlickGrid form: SGAction comes straight from the Action parameter and SQL only from
            ' PartSQL, with no fallback between them, unlike the other SQL branches.
            WebPartXML = WebPartXMLStart & vbCrLf &
                "<WebPart WPType=""SlickGrid"" AllowedExternalDomains=""" & System.Security.SecurityElement.Escape(NZStr(dr("AllowedExternalDomains"), "")) &
                             """ ReqSecret=""" & NZStr(dr("ReqSecret"), "") &
                             """ LogType=""" & System.Security.SecurityElement.Escape(NZStr(dr("LogType"), "")) &
                             """ CacheDurationS=""" & NZStr(dr("CacheDurationS"), "") &
                             """ CacheOnParams=""" & System.Security.SecurityElement.Escape(NZStr(dr("CacheOnParams"), "")) &
                             """ SecGroupNames=""" & System.Security.SecurityElement.Escape(NZStr(dr("SecGroupNames"), "")) & """>" & vbCrLf &
                "	<HandlerURL><![CDATA[]]></HandlerURL>" & vbCrLf &
                "	<SGAction>" & NZStr(HandlerURLParams("Action"), "") & "</SGAction>" & vbCrLf &
                "	<SQL><![CDATA[" & NZStr(HandlerURLParams("PartSQL"), "") & "]]></SQL>" & vbCrLf &
                "	<SQLAsyncKey></SQLAsyncKey>" & vbCrLf &
                "	<UsageRemarks><![CDATA[" & NZStr(dr("UsageRemarks"), "") & "]]></UsageRemarks>" & vbCrLf &
                "</WebPart>"
        ElseIf (InStr(HandlerURL, "/ImportExport/ExportXLSX.ashx?", CompareMethod.Text) = 1) Then
            ' Sheet names arrive as SN1, SN2 and so on, and are joined with "|". The loop stops at
            ' the first missing or empty index. For example, SN1=Data, SN2=Totals with SN3 absent
            ' gives "Data|Totals", while a gap such as SN1 and SN3 with no SN2 keeps only SN1.
            Dim ExportSheetnames As String = ""
            Dim CurSheetName As String = ""
            Dim SheetIdx As Integer = 1
            Do
                CurSheetName = NZStr(HandlerURLParams("SN" & SheetIdx), "")
                If (Len(CurSheetName) > 0) Then
                    ExportSheetnames &= CStr(IIf(Len(ExportSheetnames) > 0, "|", "")) & CurSheetName
                End If
                SheetIdx += 1
            Loop While (Len(CurSheetName) > 0)
            Dim sqlQuery As String = NZStr(HandlerURLParams("PartSQL"), "")
            If (Len(sqlQuery) = 0) Then
                sqlQuery = NZStr(HandlerURLParams("Action"), "")
            End If
            Dim ExportReportCategory As String = ""
            Dim ExportReportName As String = ""
            Dim ExportReportDescription As String = ""
            Dim ExportReportDispOrder As String = ""
            ' Fills the four report fields from tblMainReports; they stay empty when the part is
            ' not registered as an export report.
            GetExportReportDetails(WebPartID, ExportReportCategory, ExportReportName, ExportReportDescription, ExportReportDispOrder)
            ' Export SQL form adds the export filename, sheet list and report details to the
            ' common attributes.
            WebPartXML = WebPartXMLStart & vbCrLf &
                "<WebPart WPType=""Export SQL"" AllowedExternalDomains=""" & System.Security.SecurityElement.Escape(NZStr(dr("AllowedExternalDomains"), "")) &
                             """ ReqSecret=""" & NZStr(dr("ReqSecret"), "") &
                             """ LogType=""" & System.Security.SecurityElement.Escape(NZStr(dr("LogType"), "")) &
                             """ CacheDurationS=""" & NZStr(dr("CacheDurationS"), "") &
                             """ CacheOnParams=""" & System.Security.SecurityElement.Escape(NZStr(dr("CacheOnParams"), "")) &
                             """ ExportFilename=""" & System.Security.SecurityElement.Escape(NZStr(HandlerURLParams("Filename"), "")) &
                             """ ExportSheetnames=""" & System.Security.SecurityElement.Escape(ExportSheetnames) &
                             """ ExportReportCategory=""" & System.Security.SecurityElement.Escape(ExportReportCategory) &
                             """ ExportReportName=""" & System.Security.SecurityElement.Escape(ExportReportName) &
                             """ ExportReportDescription=""" & System.Security.SecurityElement.Escape(ExportReportDescription) &
                             """ ExportReportDispOrder=""" & ExportReportDispOrder &
                             """ SecGroupNames=""" & System.Security.SecurityElement.Escape(NZStr(dr("SecGroupNames"), "")) & """>" & vbCrLf &
                "	<HandlerURL><![CDATA[]]></HandlerURL>" & vbCrLf &
                "	<SGAction></SGAction>" & vbCrLf &
                "	<SQL><![CDATA[" & sqlQuery & "]]></SQL>" & vbCrLf &
                "	<SQLAsyncKey></SQLAsyncKey>" & vbCrLf &
                "	<UsageRemarks><![CDATA[" & NZStr(dr("UsageRemarks"), "") & "]]></UsageRemarks>" & vbCrLf &
                "</WebPart>"
        ElseIf (InStr(HandlerURL, "/BCMain/SlickGridDataExport.ashx?", CompareMethod.Text) = 1) Then
            ' Same sheet-name loop as in the ExportXLSX branch, with the same stop-at-first-gap
            ' rule.
            Dim SheetnamesCSV As String = ""
            Dim CurSheetName As String = ""
            Dim SheetIdx As Integer = 1
            Do
                CurSheetName = NZStr(HandlerURLParams("SN" & SheetIdx), "")
                If (Len(CurSheetName) > 0) Then
                    SheetnamesCSV &= CStr(IIf(Len(SheetnamesCSV) > 0, "|", "")) & CurSheetName
                End If
                SheetIdx += 1
            Loop While (Len(CurSheetName) > 0)
            Dim sqlQuery As String = NZStr(HandlerURLParams("PartSQL"), "")
            If (Len(sqlQuery) = 0) Then
                sqlQuery = NZStr(HandlerURLParams("Action"), "")
            End If
            Dim ExportReportCategory As String = ""
            Dim ExportReportName As String = ""
            Dim ExportReportDescription As String = ""
            Dim ExportReportDispOrder As String = ""
            GetExportReportDetails(WebPartID, ExportReportCategory, ExportReportName, ExportReportDescription, ExportReportDispOrder)
            ' Grid export form: the type is SlickGrid and SGAction is fixed to Export. The other
            ' attributes match the Export SQL form.
            WebPartXML = WebPartXMLStart & vbCrLf &
                "<WebPart WPType=""SlickGrid"" AllowedExternalDomains=""" & System.Security.SecurityElement.Escape(NZStr(dr("AllowedExternalDomains"), "")) &
                             """ ReqSecret=""" & NZStr(dr("ReqSecret"), "") &
                             """ LogType=""" & System.Security.SecurityElement.Escape(NZStr(dr("LogType"), "")) &
                             """ CacheDurationS=""" & NZStr(dr("CacheDurationS"), "") &
                             """ CacheOnParams=""" & System.Security.SecurityElement.Escape(NZStr(dr("CacheOnParams"), "")) &
                             """ ExportFilename=""" & System.Security.SecurityElement.Escape(NZStr(HandlerURLParams("Filename"), "")) &
                             """ ExportSheetnames=""" & System.Security.SecurityElement.Escape(SheetnamesCSV) &
                             """ ExportReportCategory=""" & System.Security.SecurityElement.Escape(ExportReportCategory) &
                             """ ExportReportName=""" & System.Security.SecurityElement.Escape(ExportReportName) &
                             """ ExportReportDescription=""" & System.Security.SecurityElement.Escape(ExportReportDescription) &
                             """ ExportReportDispOrder=""" & ExportReportDispOrder &
                             """ SecGroupNames=""" & System.Security.SecurityElement.Escape(NZStr(dr("SecGroupNames"), "")) & """>" & vbCrLf &
                "	<HandlerURL><![CDATA[]]></HandlerURL>" & vbCrLf &
                "	<SGAction>Export</SGAction>" & vbCrLf &
                "	<SQL><![CDATA[" & sqlQuery & "]]></SQL>" & vbCrLf &
                "	<SQLAsyncKey></SQLAsyncKey>" & vbCrLf &
                "	<UsageRemarks><![CDATA[" & NZStr(dr("UsageRemarks"), "") & "]]></UsageRemarks>" & vbCrLf &
                "</WebPart>"
        Else
            ' Any other handler URL, including an empty one, is kept verbatim in HandlerURL, and
            ' the SQL element is left empty.
            WebPartXML = WebPartXMLStart & vbCrLf &
                "<WebPart WPType=""Handler URL"" AllowedExternalDomains=""" & System.Security.SecurityElement.Escape(NZStr(dr("AllowedExternalDomains"), "")) &
                             """ ReqSecret=""" & NZStr(dr("ReqSecret"), "") &
                             """ LogType=""" & System.Security.SecurityElement.Escape(NZStr(dr("LogType"), "")) &
                             """ CacheDurationS=""" & NZStr(dr("CacheDurationS"), "") &
                             """ CacheOnParams=""" & System.Security.SecurityElement.Escape(NZStr(dr("CacheOnParams"), "")) &
                             """ SecGroupNames=""" & System.Security.SecurityElement.Escape(NZStr(dr("SecGroupNames"), "")) & """>" & vbCrLf &
                "	<HandlerURL><![CDATA[" & HandlerURL & "]]></HandlerURL>" & vbCrLf &
                "	<SGAction></SGAction>" & vbCrLf &
                "	<SQL><![CDATA[]]></SQL>" & vbCrLf &
                "	<SQLAsyncKey></SQLAsyncKey>" & vbCrLf &
                "	<UsageRemarks><![CDATA[" & NZStr(dr("UsageRemarks"), "") & "]]></UsageRemarks>" & vbCrLf &
                "</WebPart>"
        End If
        Return WebPartXML
    End Function

    ''' <summary>
    ''' Returns, through its ByRef arguments, the display category, name, description and display
    ''' order of the export report whose ReportSrc equals the part ID, using the first matching row.
    ''' </summary>
    Private Sub GetExportReportDetails(ByVal WebPartID As String, ByRef ExportReportCategory As String, ByRef ExportReportName As String, ByRef ExportReportDescription As String, ByRef ExportReportDispOrder As String)
        Dim dt As DataTable = Nothing
        ' Clearing first means a missing report row leaves all four outputs empty rather than
        ' holding the caller's values.
        ExportReportCategory = ""
        ExportReportName = ""
        ExportReportDescription = ""
        ExportReportDispOrder = ""
        Dim sql As String = "SELECT ReportID, ReportName, Description, DisplayCategory, DispOrder" &
            " FROM tblMainReports WHERE ReportType=N'ExportWebPartID' AND ReportSrc=" & SQLQuotes(WebPartID, DBType.DBStringN)
        If (ExecSQLDR(sql, dt, 240, False, "") > 0) Then
            ExportReportCategory = NZStr(dt.Rows(0)("DisplayCategory"), "")
            ExportReportName = NZStr(dt.Rows(0)("ReportName"), "")
            ExportReportDescription = NZStr(dt.Rows(0)("Description"), "")
            ' A null DispOrder becomes 99; the integer is stored into the string argument.
            ExportReportDispOrder = NZInt(dt.Rows(0)("DispOrder"), 99)
        End If
        ' A report without a category is treated as unregistered: name, description and order are
        ' cleared too, so they are only emitted alongside a non-empty category.
        If (Len(ExportReportCategory) = 0) Then
            ExportReportName = ""
            ExportReportDescription = ""
            ExportReportDispOrder = ""
        End If
    End Sub

    ''' <summary>
    ''' False makes ASP.NET create a new handler instance for each request.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
