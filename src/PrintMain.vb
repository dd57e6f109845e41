Imports System.Data.SqlClient
Imports System.Web
Imports IGWebAppSecure.Main

Public Module PrintMain

    ''' <summary>
    ''' Builds a clsExtAppFile for the configured ExtAppHostAddr and ExtAppHostPort and passes the
    ''' call straight through, so the integer result and any ErrMsg text come from
    ''' RequestExtAppFile. Under On Error Resume Next, a runtime error in the constructor or the
    ''' call is skipped. That leaves i at its initial 0, which is what the caller then receives.
    ''' </summary>
    Function RequestExtFile(ByVal URL As String, Optional ByVal OutputFile As String = "", Optional ByRef ErrMsg As String = "") As Integer
        On Error Resume Next
        Dim clsExtApp As New clsExtAppFile(ExtAppHostAddr, ExtAppHostPort)
        Dim i As Integer = clsExtApp.RequestExtAppFile(URL, OutputFile, ErrMsg)
        clsExtApp = Nothing : Return i
    End Function
    ''' <summary>
    ''' Builds the fetch address as GetFetchExtAppURL/JobID/name, where name falls back to the JobID
    ''' itself when Filename is empty. For JobID 42 and no filename the tail is "/42/42". With
    ''' Popup, the address is wrapped in a SCRIPT block from JSPopupWindowCall, with window name
    ''' "Job42" and the given size; otherwise the bare URL is returned. A JobID of zero or less
    ''' appends to ErrMsg and returns Nothing.
    ''' </summary>
    Function FetchExtAppJobHTML(ByVal JobID As Integer, Optional ByVal Popup As Boolean = True, Optional ByVal PopWidth As Integer = 500, Optional ByVal PopHeight As Integer = 500, Optional ByRef ErrMsg As String = "", Optional ByVal Filename As String = "") As String
        On Error Resume Next
        If JobID > 0 Then
            Dim URL As String = GetFetchExtAppURL & "/" & JobID & "/" & IIf(Len(Filename) = 0, JobID, Filename)
            If Popup Then : Return "<SCRIPT>" & IGWebAppSecure.Main.JSPopupWindowCall(URL, "Job" & JobID, PopWidth, PopHeight, True, True, True, True) & "</SCRIPT>"
            Else : Return URL : End If
        Else : ErrMsg &= "Invalid JobID specified." : End If
    End Function
    ''' <summary>
    ''' Writes the result of FetchExtAppJobHTML into the current response. With Popup it writes the
    ''' script block; otherwise it redirects to the URL with endResponse False, so the page keeps
    ''' executing. Success is judged by ErrMsg being empty after the call. A caller that passes in
    ''' an ErrMsg already holding text therefore gets nothing written and a False result, even for a
    ''' valid JobID.
    ''' </summary>
    Function FetchExtAppJob(ByVal JobID As Integer, Optional ByVal Popup As Boolean = True, Optional ByVal PopWidth As Integer = 500, Optional ByVal PopHeight As Integer = 500, Optional ByRef ErrMsg As String = "", Optional ByVal Filename As String = "") As Boolean
        On Error Resume Next
        Dim HTML As String = FetchExtAppJobHTML(JobID, Popup, PopWidth, PopHeight, ErrMsg, Filename)
        If Len(ErrMsg) = 0 Then : If Popup Then : System.Web.HttpContext.Current.Response.Write(HTML) : Else : System.Web.HttpContext.Current.Response.Redirect(HTML, False) : End If : FetchExtAppJob = True : End If
    End Function
    ''' <summary>
    ''' Three-parameter form of RequestPrintReport2; the six empty argument slots leave Param4 to
    ''' Param9 at their empty defaults.
    ''' </summary>
    Function RequestPrintReport(ByVal ReportID As String, ByVal PageTemplateID As String, ByVal DataConnStr As String, Optional ByVal Param1 As String = "", Optional ByVal Param2 As String = "", Optional ByVal Param3 As String = "", Optional ByVal Impersonate As Boolean = False, Optional ByRef ErrMsg As String = "", Optional ByVal DebugLog As Boolean = False, Optional ByRef DebugMsg As String = "") As Integer
        Return RequestPrintReport2(ReportID, PageTemplateID, DataConnStr, Param1, Param2, Param3, , , , , , , Impersonate, ErrMsg, DebugLog, DebugMsg)
    End Function
    ''' <summary>
    ''' Prints a stored report. It looks up the report row, optionally loads a page template's extra
    ''' HTML and CSS, expands ReportSrc through clsReportParser with up to nine parameters, and
    ''' hands the HTML to the template form of RequestPrintHTMLText. It returns that call's integer
    ''' result. If the ID is empty, no row comes back, or ReportSrc is blank, it returns 0 and
    ''' appends "Nothing to print or invalid report requested." to ErrMsg.
    ''' </summary>
    Function RequestPrintReport2(ByVal ReportID As String, ByVal PageTemplateID As String, ByVal DataConnStr As String, Optional ByVal Param1 As String = "", Optional ByVal Param2 As String = "", Optional ByVal Param3 As String = "", Optional ByVal Param4 As String = "", Optional ByVal Param5 As String = "", Optional ByVal Param6 As String = "", Optional ByVal Param7 As String = "", Optional ByVal Param8 As String = "", Optional ByVal Param9 As String = "", Optional ByVal Impersonate As Boolean = False, Optional ByRef ErrMsg As String = "", Optional ByVal DebugLog As Boolean = False, Optional ByRef DebugMsg As String = "") As Integer
        Dim clsRpt As clsReportParser : Dim ReportSrc As String : Dim i As Integer = 0
        Dim DT As New DataTable : Dim RptTmplDT As New DataTable : Dim IncludeHTML As String = String.Empty : Dim IncludeCSS As String = String.Empty
        If Len(ReportID) > 0 Then
            ' The report lookup is narrowed by the session's RecipientString, appended verbatim as
            ' an extra SQL condition. A report the current recipient cannot see therefore gives
            ' the same message as an unknown ReportID.
            If ExecSQLDR("SELECT PrintTemplateID, PrintPaperID, PrintLandscape, PrintScale, ReportSrc FROM tblMainReports WHERE ReportID=" & SQLQuotes(ReportID, DBType.DBStringN) & " AND " & CStr(System.Web.HttpContext.Current.Session("RecipientString")), DT, 240, False, "") > 0 Then
                ' The page template is optional. With an empty PageTemplateID, or no matching row,
                ' IncludeHTML and IncludeCSS stay empty strings and printing still goes ahead.
                If Len(PageTemplateID) > 0 Then
                    If ExecSQLDR("SELECT IncludeHTML, IncludeCSS FROM tblMainReportPageTmpl WHERE PageTemplateID=" & SQLQuotes(PageTemplateID, DBType.DBStringN), RptTmplDT, 240, False, "") > 0 Then
                        IncludeHTML = NZStr(RptTmplDT.Rows(0).Item("IncludeHTML"), "")
                        IncludeCSS = NZStr(RptTmplDT.Rows(0).Item("IncludeCSS"), "")
                    End If
                End If
                clsRpt = New clsReportParser
                ReportSrc = NZStr(DT.Rows(0).Item("ReportSrc"), "")
                If Len(ReportSrc) > 0 Then
                    ' The three True values fill ParamHtmlEncode, ParamReplaceCRLF and
                    ' ParamBlankAddSpc; RequestGenReport2 lets its caller choose these instead of
                    ' fixing them here.
                    ReportSrc = clsRpt.TransmorgifyText2(ReportSrc, DataConnStr, Param1, Param2, Param3, Param4, Param5, Param6, Param7, Param8, Param9, True, True, True, DebugLog)
                    ' The parser's debug log is read before the print request, so DebugMsg
                    ' reflects the expansion even when printing then fails.
                    If DebugLog Then DebugMsg = clsRpt.GetDebugLogStr(False)
                    ' Nine arguments can only match the RequestPrintHTMLText overload that takes a
                    ' PrintTemplateID. That overload rejects an empty template ID, leaving i at 0
                    ' with a message in ErrMsg. PrintLandscape is stored as a number, and any
                    ' non-zero value counts as landscape.
                    i = RequestPrintHTMLText(ReportSrc, DT.Rows(0).Item("PrintTemplateID"), DT.Rows(0).Item("PrintPaperID"), DT.Rows(0).Item("PrintLandscape") <> 0, DT.Rows(0).Item("PrintScale"), IncludeHTML, IncludeCSS, Impersonate, ErrMsg)
                Else : ErrMsg &= "Nothing to print or invalid report requested." : End If
            Else : ErrMsg &= "Nothing to print or invalid report requested." : End If
        Else : ErrMsg &= "Nothing to print or invalid report requested." : End If
        ' i is still 0 on every error branch above, so a zero return means no print request was
        ' made or it gave 0.
        clsRpt = Nothing : DT = Nothing : RptTmplDT = Nothing : Return i
    End Function
    ''' <summary>
    ''' Three-parameter form of RequestGenReport2; the six empty slots leave Param4 to Param9 empty,
    ''' while the three encoding flags are forwarded unchanged.
    ''' </summary>
    Function RequestGenReport(ByVal ReportID As String, ByVal DataConnStr As String, Optional ByVal Param1 As String = "", Optional ByVal Param2 As String = "", Optional ByVal Param3 As String = "", Optional ByVal ParamHtmlEncode As Boolean = True, Optional ByVal ParamReplaceCRLF As Boolean = True, Optional ByVal ParamBlankAddSpc As Boolean = True, Optional ByRef ErrMsg As String = "", Optional ByVal DebugLog As Boolean = False, Optional ByRef DebugMsg As String = "") As String
        Return RequestGenReport2(ReportID, DataConnStr, Param1, Param2, Param3, , , , , , , ParamHtmlEncode, ParamReplaceCRLF, ParamBlankAddSpc, ErrMsg, DebugLog, DebugMsg)
    End Function
    ''' <summary>
    ''' Works like RequestPrintReport2 but stops after expansion: it returns the transformed
    ''' ReportSrc instead of sending it to the print host, and the caller chooses the encoding
    ''' flags. It returns "" and appends "Nothing to generate or invalid report requested." in three
    ''' cases: an empty ID, no row from the recipient-filtered lookup, or a blank ReportSrc.
    ''' </summary>
    Function RequestGenReport2(ByVal ReportID As String, ByVal DataConnStr As String, Optional ByVal Param1 As String = "", Optional ByVal Param2 As String = "", Optional ByVal Param3 As String = "", Optional ByVal Param4 As String = "", Optional ByVal Param5 As String = "", Optional ByVal Param6 As String = "", Optional ByVal Param7 As String = "", Optional ByVal Param8 As String = "", Optional ByVal Param9 As String = "", Optional ByVal ParamHtmlEncode As Boolean = True, Optional ByVal ParamReplaceCRLF As Boolean = True, Optional ByVal ParamBlankAddSpc As Boolean = True, Optional ByRef ErrMsg As String = "", Optional ByVal DebugLog As Boolean = False, Optional ByRef DebugMsg As String = "") As String
        Dim clsRpt As clsReportParser : Dim ReportSrc As String : Dim i As String = ""
        Dim DT As New DataTable
        If Len(ReportID) > 0 Then
            If ExecSQLDR("SELECT ReportSrc FROM tblMainReports WHERE ReportID=" & SQLQuotes(ReportID, DBType.DBStringN) & " AND " & CStr(System.Web.HttpContext.Current.Session("RecipientString")), DT, 240, False, "") > 0 Then
                clsRpt = New clsReportParser
                ReportSrc = NZStr(DT.Rows(0).Item("ReportSrc"), "")
                If Len(ReportSrc) > 0 Then
                    i = clsRpt.TransmorgifyText2(ReportSrc, DataConnStr, Param1, Param2, Param3, Param4, Param5, Param6, Param7, Param8, Param9, ParamHtmlEncode, ParamReplaceCRLF, ParamBlankAddSpc, DebugLog)
                    If DebugLog Then DebugMsg = clsRpt.GetDebugLogStr(False)
                Else : ErrMsg &= "Nothing to generate or invalid report requested." : End If
            Else : ErrMsg &= "Nothing to generate or invalid report requested." : End If
        Else : ErrMsg &= "Nothing to generate or invalid report requested." : End If
        clsRpt = Nothing : DT = Nothing : Return i
    End Function
    ''' <summary>
    ''' Runs clsReportParser.TransmorgifyText2 directly on caller-supplied text rather than a stored
    ''' report, passing Param4 to Param9 as empty strings. There is no database lookup here, though
    ''' DataConnStr is handed to the parser. Empty input returns "" and appends "Nothing to
    ''' transmorgify." to ErrMsg.
    ''' </summary>
    Function TransmorgifyText(ByVal InputText As String, ByVal DataConnStr As String, Optional ByVal Param1 As String = "", Optional ByVal Param2 As String = "", Optional ByVal Param3 As String = "", Optional ByVal ParamHtmlEncode As Boolean = True, Optional ByVal ParamReplaceCRLF As Boolean = True, Optional ByVal ParamBlankAddSpc As Boolean = True, Optional ByRef ErrMsg As String = "", Optional ByVal DebugLog As Boolean = False, Optional ByRef DebugMsg As String = "") As String
        Dim clsRpt As clsReportParser : Dim i As String = ""
        If Len(InputText) > 0 Then
            clsRpt = New clsReportParser
            i = clsRpt.TransmorgifyText2(InputText, DataConnStr, Param1, Param2, Param3, "", "", "", "", "", "", ParamHtmlEncode, ParamReplaceCRLF, ParamBlankAddSpc, DebugLog)
            If DebugLog Then DebugMsg = clsRpt.GetDebugLogStr(False)
        Else : ErrMsg &= "Nothing to transmorgify." : End If
        clsRpt = Nothing : Return i
    End Function
    ''' <summary>
    ''' Nine-parameter version of TransmorgifyText with the same empty-input rule; every parameter
    ''' and flag is forwarded to the parser in the same order.
    ''' </summary>
    Function TransmorgifyText2(ByVal InputText As String, ByVal DataConnStr As String, Optional ByVal Param1 As String = "", Optional ByVal Param2 As String = "", Optional ByVal Param3 As String = "", Optional ByVal Param4 As String = "", Optional ByVal Param5 As String = "", Optional ByVal Param6 As String = "", Optional ByVal Param7 As String = "", Optional ByVal Param8 As String = "", Optional ByVal Param9 As String = "", Optional ByVal ParamHtmlEncode As Boolean = True, Optional ByVal ParamReplaceCRLF As Boolean = True, Optional ByVal ParamBlankAddSpc As Boolean = True, Optional ByRef ErrMsg As String = "", Optional ByVal DebugLog As Boolean = False, Optional ByRef DebugMsg As String = "") As String
        Dim clsRpt As clsReportParser : Dim i As String = ""
        If Len(InputText) > 0 Then
            clsRpt = New clsReportParser
            i = clsRpt.TransmorgifyText2(InputText, DataConnStr, Param1, Param2, Param3, Param4, Param5, Param6, Param7, Param8, Param9, ParamHtmlEncode, ParamReplaceCRLF, ParamBlankAddSpc, DebugLog)
            If DebugLog Then DebugMsg = clsRpt.GetDebugLogStr(False)
        Else : ErrMsg &= "Nothing to transmorgify." : End If
        clsRpt = Nothing : Return i
    End Function
    ''' <summary>
    ''' Sends a URL to the print host at PrintHostAddr and PrintHostPort. RequestPrint's first
    ''' positional slot carries a URL and its second carries raw HTML, so this overload fills only
    ''' the first. PaperID defaults to 7 and PrintScale to 100. Terminate is called before the
    ''' object is released. Under On Error Resume Next, a failure leaves the return value at 0.
    ''' </summary>
    Function RequestPrintHTML(ByVal InputURL As String, Optional ByVal PaperID As Integer = 7, Optional ByVal Landscape As Boolean = False, Optional ByVal PrintScale As Single = 100, Optional ByVal Impersonate As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
        On Error Resume Next
        Dim clsPrint As New clsPrint(PrintHostAddr, PrintHostPort)
        RequestPrintHTML = clsPrint.RequestPrint(InputURL, , , PaperID, Landscape, PrintScale, , , , Impersonate, ErrMsg)
        clsPrint.Terminate() : clsPrint = Nothing
    End Function
    ''' <summary>
    ''' Template form of RequestPrintHTML, adding PrintTemplateID and the page template's HTML and
    ''' CSS to the same call. An empty PrintTemplateID is rejected before any print object is
    ''' created, returning 0 with a message in ErrMsg.
    ''' </summary>
    Function RequestPrintHTML(ByVal InputURL As String, ByVal PrintTemplateID As String, Optional ByVal PaperID As Integer = 7, Optional ByVal Landscape As Boolean = False, Optional ByVal PrintScale As Single = 100, Optional ByRef IncludePageHTML As String = "", Optional ByRef IncludeCSS As String = "", Optional ByVal Impersonate As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
        On Error Resume Next
        If Len(PrintTemplateID) > 0 Then
            Dim clsPrint As New clsPrint(PrintHostAddr, PrintHostPort)
            RequestPrintHTML = clsPrint.RequestPrint(InputURL, , , PaperID, Landscape, PrintScale, PrintTemplateID, IncludePageHTML, IncludeCSS, Impersonate, ErrMsg)
            clsPrint.Terminate() : clsPrint = Nothing
        Else : ErrMsg &= "Current overloaded function requires a valid TemplateID" : End If
    End Function
    ''' <summary>
    ''' Like the URL form of RequestPrintHTML, except the HTML text goes into RequestPrint's second
    ''' slot and the URL slot is left empty.
    ''' </summary>
    Function RequestPrintHTMLText(ByVal InputHTMLText As String, Optional ByVal PaperID As Integer = 7, Optional ByVal Landscape As Boolean = False, Optional ByVal PrintScale As Single = 100, Optional ByVal Impersonate As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
        On Error Resume Next
        Dim clsPrint As New clsPrint(PrintHostAddr, PrintHostPort)
        RequestPrintHTMLText = clsPrint.RequestPrint(, InputHTMLText, , PaperID, Landscape, PrintScale, , , , Impersonate, ErrMsg)
        clsPrint.Terminate() : clsPrint = Nothing
    End Function
    ''' <summary>
    ''' Template form of RequestPrintHTMLText, the one RequestPrintReport2 reaches. It requires a
    ''' non-empty PrintTemplateID, and IncludePageHTML and IncludeCSS travel with the request beside
    ''' the report HTML.
    ''' </summary>
    Function RequestPrintHTMLText(ByVal InputHTMLText As String, ByVal PrintTemplateID As String, Optional ByVal PaperID As Integer = 7, Optional ByVal Landscape As Boolean = False, Optional ByVal PrintScale As Single = 100, Optional ByRef IncludePageHTML As String = "", Optional ByRef IncludeCSS As String = "", Optional ByVal Impersonate As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
        On Error Resume Next
        If Len(PrintTemplateID) > 0 Then
            Dim clsPrint As New clsPrint(PrintHostAddr, PrintHostPort)
            RequestPrintHTMLText = clsPrint.RequestPrint(, InputHTMLText, , PaperID, Landscape, PrintScale, PrintTemplateID, IncludePageHTML, IncludeCSS, Impersonate, ErrMsg)
            clsPrint.Terminate() : clsPrint = Nothing
        Else : ErrMsg &= "Current overloaded function requires a valid TemplateID" : End If
    End Function
    ''' <summary>
    ''' Print-job counterpart of FetchExtAppJob, built on FetchPrintJobHTML. The same rule applies:
    ''' ErrMsg must be empty afterwards for anything to be written and True returned.
    ''' </summary>
    Function FetchPrintJob(ByVal JobID As Integer, Optional ByVal Popup As Boolean = True, Optional ByVal PopWidth As Integer = 500, Optional ByVal PopHeight As Integer = 500, Optional ByRef ErrMsg As String = "", Optional ByVal Filename As String = "") As Boolean
        On Error Resume Next
        Dim HTML As String = FetchPrintJobHTML(JobID, Popup, PopWidth, PopHeight, ErrMsg, Filename)
        If Len(ErrMsg) = 0 Then : If Popup Then : System.Web.HttpContext.Current.Response.Write(HTML) : Else : System.Web.HttpContext.Current.Response.Redirect(HTML, False) : End If : FetchPrintJob = True : End If
    End Function
    ''' <summary>
    ''' Same construction as FetchExtAppJobHTML but against GetFetchPrintURL, and the default file
    ''' name gets a ".pdf" suffix. JobID 17 with no Filename gives ".../17/17.pdf".
    ''' </summary>
    Function FetchPrintJobHTML(ByVal JobID As Integer, Optional ByVal Popup As Boolean = True, Optional ByVal PopWidth As Integer = 500, Optional ByVal PopHeight As Integer = 500, Optional ByRef ErrMsg As String = "", Optional ByVal Filename As String = "") As String
        On Error Resume Next
        If JobID > 0 Then
            Dim URL As String = GetFetchPrintURL & "/" & JobID & "/" & IIf(Len(Filename) = 0, JobID & ".pdf", Filename)
            If Popup Then : Return "<SCRIPT>" & IGWebAppSecure.Main.JSPopupWindowCall(URL, "Job" & JobID, PopWidth, PopHeight, True, True, True, True) & "</SCRIPT>"
            Else : Return URL : End If
        Else : ErrMsg &= "Invalid JobID specified." : End If
    End Function
    Function InsertDataValue(ByVal KeyValue As String, ByVal DataValue As String, ByVal Createdby As Integer, Optional ByVal ExpiryAfter As Integer = 1) As Integer
        Return NZInt(ExecSQLNonQuery("UPDATE tblMainTempStore SET DataValue=" & SQLQuotes(DataValue, DBType.DBStringN) & " WHERE KeyValue=" & SQLQuotes(KeyValue, DBType.DBStringN) & "; IF @@ROWCOUNT=0 INSERT INTO tblMainTempStore (KeyValue,DataValue,CreatedBy,ExpiryDate) VALUES (" & SQLQuotes(KeyValue, DBType.DBStringN) & "," & SQLQuotes(DataValue, DBType.DBStringN) & "," & Createdby & ",GETDATE()+" & NZInt(ExpiryAfter, 0) & ");", 240, False, ""), 0)
    End Function
    ''' <summary>
    ''' Reads a value stored by InsertDataValue, matching on KeyValue alone, so ExpiryDate plays no
    ''' part in this lookup. An absent key gives "" through NZStr's fallback.
    ''' </summary>
    Function GetDataValue(ByVal KeyValue As String) As String
        Dim SQL As String = "" : SQL = "SELECT DataValue FROM tblMainTempStore WHERE KeyValue=" & SQLQuotes(KeyValue, DBType.DBStringN)
        Return NZStr(ExecSQLScalar(SQL, 240, False, ""), "")
    End Function
    ''' <summary>
    ''' Output formats for CrytalReport_Request. CRViewer is 0 and the remaining members take 1 to 7
    ''' in order. CRViewer is the only member that adds no OutputFormat parameter to the URL.
    ''' </summary>
    Enum CrystalOutputFormat
        CRViewer = 0
        htm
        pdf
        xls
        xls_r
        doc
        csv
        xml
    End Enum
    ''' <summary>
    ''' Data types a report parameter can carry in the URL. Every member except str makes
    ''' CrytalReport_GetURLParam add a "_DT" companion parameter.
    ''' </summary>
    Enum CrystalURLParamDataType
        datetime
        int
        dbl
        str
    End Enum
    ''' <summary>
    ''' Builds the ReportCrystal.aspx address for a report and records the request in the session
    ''' entry "ReqRID". Returns "" for an empty ReportID; ErrMsg is not written by this method.
    ''' </summary>
    Function CrytalReport_Request(ByVal ReportID As String, Optional ByVal OutputFormat As CrystalOutputFormat = CrystalOutputFormat.CRViewer, Optional ByVal OutputFilename As String = "", Optional ByRef ErrMsg As String = "") As String
        If Len(ReportID) > 0 Then
            ' ReqRID holds pipe-wrapped IDs, most recent first; pipes inside ReportID are stripped
            ' so each entry stays delimited. With ReqRID "|B||A|" and ReportID "A", the existing
            ' "|A|" is removed and re-added at the front, giving "|A||B|". The list is cut to 100
            ' characters, which can truncate the oldest entry partway.
            Dim ReqRIDStr As String = NZStr(System.Web.HttpContext.Current.Session("ReqRID"), "") : Dim ReportIDStr As String = "|" & Replace(ReportID, "|", "") & "|"
            If Len(ReqRIDStr) > 0 Then : System.Web.HttpContext.Current.Session("ReqRID") = Mid(ReportIDStr & Replace(ReqRIDStr, ReportIDStr, ""), 1, 100) : Else : System.Web.HttpContext.Current.Session("ReqRID") = Mid(ReportIDStr, 1, 100) : End If

            ' RID is URL-encoded. With CRViewer, no OutputFormat is added, since the Select below
            ' has no case for it.
            Dim URL As String = IGWebAppSecure.Main.GetReqAppPath() & "/Reports/ReportCrystal.aspx?RID=" & HttpUtility.UrlEncode(ReportID)
            Select Case OutputFormat
                Case CrystalOutputFormat.csv : URL &= "&OutputFormat=csv"
                Case CrystalOutputFormat.doc : URL &= "&OutputFormat=doc"
                Case CrystalOutputFormat.htm : URL &= "&OutputFormat=htm"
                Case CrystalOutputFormat.pdf : URL &= "&OutputFormat=pdf"
                Case CrystalOutputFormat.xls : URL &= "&OutputFormat=xls"
                Case CrystalOutputFormat.xls_r : URL &= "&OutputFormat=xls_r"
                Case CrystalOutputFormat.xml : URL &= "&OutputFormat=xml"
            End Select
            ' OutputFilename is appended only when given, and is URL-encoded like RID.
            If Len(OutputFilename) > 0 Then URL &= "&OutputFilename=" & HttpUtility.UrlEncode(OutputFilename)
            Return URL
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Builds the same URL as the other overload, then appends one query parameter for each marked
    ''' control found under CtrlColl. Controls are scanned only when a URL was produced, so an empty
    ''' ReportID still returns "".
    ''' </summary>
    Function CrytalReport_Request(ByVal ReportID As String, ByRef CtrlColl As System.Web.UI.ControlCollection, Optional ByVal OutputFormat As CrystalOutputFormat = CrystalOutputFormat.CRViewer, Optional ByVal OutputFilename As String = "", Optional ByRef ErrMsg As String = "") As String
        Dim RequestURL As String = CrytalReport_Request(ReportID, OutputFormat, OutputFilename, ErrMsg)
        If Len(RequestURL) > 0 Then : Call PG_GetCrystalParamsValue(CtrlColl, RequestURL) : End If
        Return RequestURL
    End Function
    ''' <summary>
    ''' Produces "name=value" with both parts URL-encoded. For the non-string types it adds
    ''' "&amp;name_DT=dbl", "&amp;name_DT=dt" or "&amp;name_DT=int"; str adds nothing.
    ''' ("Qty","5",int) yields "Qty=5&amp;Qty_DT=int". An empty name or value returns "", so blank
    ''' inputs drop out of the request.
    ''' </summary>
    Function CrytalReport_GetURLParam(ByVal ParamName As String, ByVal ParamValue As String, Optional ByVal ParamDataType As CrystalURLParamDataType = CrystalURLParamDataType.str) As String
        If (Len(ParamName) > 0 And Len(ParamValue) > 0) Then
            Dim RequestURL As String = HttpUtility.UrlEncode(ParamName) & "=" & HttpUtility.UrlEncode(ParamValue)
            Select Case ParamDataType
                Case CrystalURLParamDataType.dbl : RequestURL &= "&" & HttpUtility.UrlEncode(ParamName) & "_DT=dbl"
                Case CrystalURLParamDataType.datetime : RequestURL &= "&" & HttpUtility.UrlEncode(ParamName) & "_DT=dt"
                Case CrystalURLParamDataType.int : RequestURL &= "&" & HttpUtility.UrlEncode(ParamName) & "_DT=int"
            End Select
            Return RequestURL
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Walks the control tree depth first, appending a parameter for each WebControl that has a
    ''' "cr_param" attribute and a non-empty value from _GetControlData. ParamQueryString is ByRef
    ''' and grows in place through the recursion, each entry prefixed with "&amp;".
    ''' </summary>
    Private Sub PG_GetCrystalParamsValue(ByRef CtrlColl As System.Web.UI.ControlCollection, ByRef ParamQueryString As String)
        For Each MyControl As System.Web.UI.Control In CtrlColl
            Dim targetControl As System.Web.UI.WebControls.WebControl = TryCast(MyControl, System.Web.UI.WebControls.WebControl)
            If (targetControl IsNot Nothing) Then
                Dim crTgt As String = NZStr(targetControl.Attributes("cr_param"), "") : Dim crTgtDT As String = NZStr(targetControl.Attributes("cr_paramdt"), "") : Dim ControlValue As String = _GetControlData(targetControl)
                If (Len(crTgt) > 0 And Len(ControlValue) > 0) Then
                    ' The "cr_paramdt" attribute picks the type: "dt", "dbl" and "int" map to
                    ' their enum members. Anything else, including a missing attribute, is sent as
                    ' a string.
                    Select Case crTgtDT
                        Case "dt" : ParamQueryString &= "&" & CrytalReport_GetURLParam(crTgt, ControlValue, CrystalURLParamDataType.datetime)
                        Case "dbl" : ParamQueryString &= "&" & CrytalReport_GetURLParam(crTgt, ControlValue, CrystalURLParamDataType.dbl)
                        Case "int" : ParamQueryString &= "&" & CrytalReport_GetURLParam(crTgt, ControlValue, CrystalURLParamDataType.int)
                        Case Else : ParamQueryString &= "&" & CrytalReport_GetURLParam(crTgt, ControlValue, CrystalURLParamDataType.str)
                    End Select
                End If
            End If
            ' Children are visited whether or not the parent itself is a WebControl, so parameters
            ' inside plain containers are still collected.
            If MyControl.HasControls Then PG_GetCrystalParamsValue(MyControl.Controls, ParamQueryString)
        Next
    End Sub
    ''' <summary>
    ''' Resolves a ReportID to a report file and hands it to CrystalReport_Init_RptPath. The lookup
    ''' admits only ReportType 'Crystal' or 'Crystal2' and applies the session RecipientString
    ''' condition. A missing report and a forbidden one both get the "Could not find report"
    ''' message. Every failure path returns False with the reason in ErrMsg.
    ''' </summary>
    Friend Function CrystalReport_Init_RptID(ByVal ReportID As String, ByVal ReportTitleOutputFilename As String, ByRef ObjRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef ObjCRV As CrystalDecisions.Web.CrystalReportViewer, ByRef ErrMsg As String) As Boolean
        On Error GoTo L0
        Dim IsSuccess As Boolean = False : Dim RsRpt As System.Data.DataTable = Nothing
        If ExecSQLDR("SELECT TOP 1 ReportSrc,Description FROM tblMainReports WHERE ReportType IN ('Crystal','Crystal2') AND ReportID=" & SQLQuotes(ReportID, DBType.DBStringN) & " AND " & NZStr(System.Web.HttpContext.Current.Session("RecipientString"), ""), RsRpt, 240, False, "") > 0 Then
            Dim ReportSrc As String = NZStr(RsRpt.Rows(0).Item("ReportSrc")) : Dim RptPath As String = "" : Dim ReportDescription As String = ""
            ' A ReportSrc without ":" is treated as relative. Leading backslashes are stripped and
            ' the rest is joined to CrystalReportsRootDir, so "\Sales\R1.rpt" and "Sales\R1.rpt"
            ' both become root\Sales\R1.rpt. A value containing a colon, such as a drive path, is
            ' used as given.
            If InStr(ReportSrc, ":") <= 0 Then
                While ReportSrc.StartsWith("\") : ReportSrc = Right(ReportSrc, Len(ReportSrc) - 1) : End While : RptPath = CrystalReportsRootDir & "\" & ReportSrc
                If Len(RptPath) > 0 Then
                    ' When the relative file is not found, the module-level CrystalReportsRootDir
                    ' is reloaded from GetCrystalReportsRootDir and the path is rebuilt once. The
                    ' reloaded root stays in place for later calls too.
                    If Not System.IO.File.Exists(RptPath) Then
                        CrystalReportsRootDir = GetCrystalReportsRootDir : RptPath = CrystalReportsRootDir & "\" & ReportSrc
                    End If
                End If
            Else : RptPath = ReportSrc : End If
            If Len(RptPath) > 0 AndAlso System.IO.File.Exists(RptPath) Then
                If Len(ReportTitleOutputFilename) = 0 Then ReportDescription = NZStr(RsRpt.Rows(0).Item("Description"))
                ' With no title supplied, the ReportID becomes the title, which
                ' CrystalReport_Init_RptPath turns into the viewer's ID.
                If Len(ReportTitleOutputFilename) = 0 Then ReportTitleOutputFilename = ReportID
                Return CrystalReport_Init_RptPath(RptPath, ReportTitleOutputFilename, ObjRpt, ObjCRV, ErrMsg)
            Else : ErrMsg &= "Report Path for ReportID " & ReportID & " incorrectly configured. (RptPath: " & RptPath & ")" : End If
        Else : ErrMsg &= "Could not find report (ReportID: " & ReportID & ") or you do not have permission to run this report." : End If
        Exit Function
' Runtime errors land here: the message is appended to ErrMsg and logged, and the function returns
' False.
L0:     ErrMsg &= "CrystalReport_Init_RptID (ReportID: " & ReportID & ") Err " & Err.Number & ": " & Err.Description : ModuleLog(ErrMsg)
    End Function
    ''' <summary>
    ''' Prepares the viewer and report document. The title, with spaces turned into underscores,
    ''' becomes ObjCRV.ID, and the .rpt file is loaded into a new ReportDocument placed in ObjRpt.
    ''' The login details from GetDBLoginDetails are then applied through _setCrystalReport, which
    ''' also binds the viewer. ObjCRV must not be Nothing when a title is given, because its ID is
    ''' set first.
    ''' </summary>
    Friend Function CrystalReport_Init_RptPath(ByVal ReportPath As String, ByVal ReportTitleOutputFilename As String, ByRef ObjRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef ObjCRV As CrystalDecisions.Web.CrystalReportViewer, ByRef ErrMsg As String) As Boolean
        Try
            If Len(ReportTitleOutputFilename) > 0 Then ObjCRV.ID = Replace(ReportTitleOutputFilename, " ", "_")
            ObjRpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument : ObjRpt.Load(ReportPath)
            Dim PrintServerName As String = "" : Dim PrintDbName As String = "" : Dim PrintIntegratedSecurity As Boolean = False : Dim PrintDBUsername As String = "" : Dim PrintDBPassword As String = ""
            Call GetDBLoginDetails(PrintServerName, PrintDbName, PrintIntegratedSecurity, PrintDBUsername, PrintDBPassword)
            ' _setCrystalReport logs and absorbs its own errors, so a True result means the file
            ' loaded, not that every logon change was applied.
            Call _setCrystalReport(PrintServerName, PrintDbName, PrintIntegratedSecurity, PrintDBUsername, PrintDBPassword, ObjRpt, ObjCRV)
            Return True
        Catch ex As Exception
            ErrMsg &= "CrystalReport_Init_RptPath (ReportPath: " & ReportPath & ") Exception: " & ex.Message
            If ex.InnerException IsNot Nothing Then
                ErrMsg &= vbCrLf & "Inner Exception: " & ex.InnerException.Message
                If ex.InnerException.InnerException IsNot Nothing Then ErrMsg &= vbCrLf & "Inner Inner Exception: " & ex.InnerException.InnerException.Message
            End If
            ModuleLog(ErrMsg) : Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Turns a report's parameter list into definition lines, one per line, each holding 14
    ''' pipe-separated fields inside "{{ }}". The name comes first and the prompt text last. Date
    ''' parameters carry "date" in the second field and "datepicker" in the ninth. MyLoginID
    ''' parameters are left out, because the assign methods fill them from the current login.
    ''' </summary>
    Friend Function CrystalReport_GetParamDefinitions(ByRef RptParams As CrystalDecisions.Shared.ParameterFields, ByRef ErrMsg As String) As String
        On Error GoTo L0
        ' The incoming ErrMsg is set aside and restored on success, so callers see their own text
        ' unchanged. After an error, the caller's text is kept and the new message is joined to it
        ' with "; ".
        Dim i As String = "" : Dim StoredErrMsg As String = ErrMsg : Dim RetStr As String = "" : ErrMsg = ""
        For Each ParamField As CrystalDecisions.Shared.ParameterField In RptParams
            Dim ParamName As String = ParamField.Name
            If StrComp(ParamName, "@MyLoginID", CompareMethod.Text) = 0 OrElse StrComp(ParamName, "MyLoginID", CompareMethod.Text) = 0 Then
                ''Do nothing -- don not include in UI param table
            Else
                Select Case ParamField.ParameterValueType
                    ' Only date parameters get a distinct layout; every other Crystal value kind,
                    ' numbers included, uses the plain form.
                    Case CrystalDecisions.Shared.ParameterValueKind.DateParameter : RetStr &= "{{" & ParamName & "|date|||||||datepicker|||||" & ParamField.PromptText & "}}" & vbCrLf
                    Case Else : RetStr &= "{{" & ParamName & "|||||||||||||" & ParamField.PromptText & "}}" & vbCrLf
                End Select
            End If
        Next
        ' The OutputFormat line is added even when the report has no other parameters, so a
        ' successful result is never empty. Its choices are separated by "•", with pdf as the
        ' default.
        RetStr &= "{{OutputFormat||||||||select|pdf•xlsx•xlsx_r•docx•csv•html|pdf•xlsx•xlsx_r•docx•csv•html|pdf||Output Type}}"
        ErrMsg = StoredErrMsg : Return RetStr
' Reached only through On Error, since the success path returns above; the function then returns
' Nothing.
L0:     ErrMsg = IIf(Len(StoredErrMsg) > 0, StoredErrMsg & "; ", "") & "CrystalReport_GetParamDefinitions Err " & Err.Number & ": " & Err.Description : ModuleLog(ErrMsg)
    End Function
    ''' <summary>
    ''' Fills the main report's parameter values. It uses the object form when InputParamsJSON is
    ''' set and falls back to the NameValueCollection otherwise. Returns True when the chosen helper
    ''' succeeds. A False helper result also jumps to L2, where Err holds no error, so the helper's
    ''' message is followed by an entry with number 0.
    ''' </summary>
    Friend Function CrystalReport_AssignParams_RptNSub(ByRef ObjRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef InputParams As Specialized.NameValueCollection, ByRef InputParamsJSON As Object, ByRef ErrMsg As String) As Boolean
        On Error GoTo L2
        If InputParamsJSON IsNot Nothing Then
            If _CrystalReport_AssignParams2(InputParamsJSON, ObjRpt.ParameterFields, ErrMsg) Then GoTo L0 Else GoTo L2
        Else
            If _CrystalReport_AssignParams(InputParams, ObjRpt.ParameterFields, ErrMsg) Then GoTo L0 Else GoTo L2
        End If
L0:     Return True
L2:     ErrMsg &= "CrystalReport_AssignParams_RptNSub Err " & Err.Number & ": " & Err.Description : ModuleLog(ErrMsg)
    End Function
    Friend Function _CrystalReport_AssignParams(ByRef InputParams As Specialized.NameValueCollection, ByRef RptParams As CrystalDecisions.Shared.ParameterFields, ByRef ErrMsg As String) As Boolean
        On Error GoTo L0
        _CrystalReport_AssignParams = False : Dim StoredErrMsg As String = ErrMsg : ErrMsg = ""
        For Each ParamField As CrystalDecisions.Shared.ParameterField In RptParams
            Dim ParamName As String = ParamField.Name
            If StrComp(ParamName, "@MyLoginID", CompareMethod.Text) = 0 OrElse StrComp(ParamName, "MyLoginID", CompareMethod.Text) = 0 Then
                Dim PDiscreteVal As New CrystalDecisions.Shared.ParameterDiscreteValue : PDiscreteVal.Value = GetCurrentLoginID() : ParamField.CurrentValues.Clear() : ParamField.CurrentValues.Add(PDiscreteVal)
            Else
                ' AllKeys.Contains compares key strings exactly, so a key in a different letter
                ' case is not found here, while the MyLoginID test above ignores case.
                If Not InputParams.AllKeys.Contains(ParamName) Then
                    ' And evaluates both sides, so the collection is searched for the stripped
                    ' name even when the first character is not "@"; the result is used only when
                    ' both tests pass.
                    If Left(ParamName, 1) = "@" And InputParams.AllKeys.Contains(Mid(ParamName, 2)) Then : ParamName = Mid(ParamName, 2) : Else : ErrMsg &= IIf(Len(ErrMsg) > 0, ", ", "") & ParamName : ParamName = "" : End If
                End If
                If Len(ParamName) > 0 Then
                    Dim DiscreteVal As New CrystalDecisions.Shared.ParameterDiscreteValue
                    ' The companion key "<name>_DT", built from the already stripped name, picks
                    ' the conversion; Qty=5 with Qty_DT=int gives the integer 5. "getdate" on a
                    ' date gives Now. "@@loginid" on an int or string gives the login ID, and int
                    ' also accepts "myloginid". Any other or missing type marker sends the value
                    ' as a string.
                    Select Case LCase(NZStr(InputParams.Item(ParamName & "_DT")))
                        Case "date", "dt" : If StrComp(NZStr(InputParams.Item(ParamName)), "getdate", CompareMethod.Text) = 0 Then : DiscreteVal.Value = Now() : Else : DiscreteVal.Value = NZDate(InputParams.Item(ParamName)) : End If
                        Case "int" : If StrComp(LCase(NZStr(InputParams.Item(ParamName))), "@@loginid", CompareMethod.Text) = 0 Or StrComp(NZStr(InputParams.Item(ParamName)), "myloginid", CompareMethod.Text) = 0 Then : DiscreteVal.Value = GetCurrentLoginID() : Else : DiscreteVal.Value = NZInt(InputParams.Item(ParamName)) : End If
                        Case "dbl" : DiscreteVal.Value = NZDbl(InputParams.Item(ParamName))
                        Case Else : If StrComp(LCase(NZStr(InputParams.Item(ParamName))), "@@loginid", CompareMethod.Text) = 0 Then : DiscreteVal.Value = GetCurrentLoginID() : Else : DiscreteVal.Value = NZStr(InputParams.Item(ParamName)) : End If
                    End Select
                    ' Current values are cleared first, so the parameter ends up holding exactly
                    ' one discrete value.
                    ParamField.CurrentValues.Clear() : ParamField.CurrentValues.Add(DiscreteVal)
                End If
            End If
        Next
        If Len(ErrMsg) > 0 Then : ErrMsg = "Missing Param(s): " & ErrMsg : Else : _CrystalReport_AssignParams = True : End If
        ' The caller's earlier ErrMsg is put back in front. With stored text "X" and no missing
        ' names the result is "X; "; with nothing stored it is just this call's text.
        ErrMsg = IIf(Len(StoredErrMsg) > 0, StoredErrMsg & "; ", "") & ErrMsg : Exit Function
' At this point ErrMsg holds only this call's text, because the caller's text was set aside at the
' start; the result stays False.
L0:     ErrMsg &= "_CrystalReport_AssignParams Err " & Err.Number & ": " & Err.Description : ModuleLog(ErrMsg)
    End Function
    ''' <summary>
    ''' Follows the same rules as _CrystalReport_AssignParams, but reads its input from a general
    ''' object through HasProperty and GetProperty instead of a NameValueCollection.
    ''' </summary>
    Friend Function _CrystalReport_AssignParams2(ByRef InputParams As Object, ByRef RptParams As CrystalDecisions.Shared.ParameterFields, ByRef ErrMsg As String) As Boolean
        On Error GoTo L0
        _CrystalReport_AssignParams2 = False : Dim StoredErrMsg As String = ErrMsg : ErrMsg = ""
        For Each ParamField As CrystalDecisions.Shared.ParameterField In RptParams
            Dim ParamName As String = ParamField.Name
            If StrComp(ParamName, "@MyLoginID", CompareMethod.Text) = 0 OrElse StrComp(ParamName, "MyLoginID", CompareMethod.Text) = 0 Then
                Dim PDiscreteVal As New CrystalDecisions.Shared.ParameterDiscreteValue : PDiscreteVal.Value = GetCurrentLoginID() : ParamField.CurrentValues.Clear() : ParamField.CurrentValues.Add(PDiscreteVal)
            Else
                If Not HasProperty(InputParams, ParamName) Then
                    If Left(ParamName, 1) = "@" And HasProperty(InputParams, Mid(ParamName, 2)) Then : ParamName = Mid(ParamName, 2) : Else : ErrMsg &= IIf(Len(ErrMsg) > 0, ", ", "") & ParamName : ParamName = "" : End If
                End If
                If Len(ParamName) > 0 Then
                    Dim DiscreteVal As New CrystalDecisions.Shared.ParameterDiscreteValue
                    ' The type marker is again read from the "<name>_DT" member, after any "@" has
                    ' been stripped from the name.
                    Select Case LCase(GetProperty(InputParams, ParamName & "_DT"))
                        Case "date", "dt" : If StrComp(GetProperty(InputParams, ParamName), "getdate", CompareMethod.Text) = 0 Then : DiscreteVal.Value = Now() : Else : DiscreteVal.Value = NZDate(GetProperty(InputParams, ParamName)) : End If
                        Case "int" : If StrComp(LCase(GetProperty(InputParams, ParamName)), "@@loginid", CompareMethod.Text) = 0 Or StrComp(GetProperty(InputParams, ParamName), "myloginid", CompareMethod.Text) = 0 Then : DiscreteVal.Value = GetCurrentLoginID() : Else : DiscreteVal.Value = NZInt(GetProperty(InputParams, ParamName)) : End If
                        Case "dbl" : DiscreteVal.Value = NZDbl(GetProperty(InputParams, ParamName))
                        ' In the string case the value from GetProperty is assigned as returned,
                        ' without passing through NZStr as the collection version does.
                        Case Else : If StrComp(LCase(GetProperty(InputParams, ParamName)), "@@loginid", CompareMethod.Text) = 0 Then : DiscreteVal.Value = GetCurrentLoginID() : Else : DiscreteVal.Value = GetProperty(InputParams, ParamName) : End If
                    End Select
                    ParamField.CurrentValues.Clear() : ParamField.CurrentValues.Add(DiscreteVal)
                End If
            End If
        Next
        If Len(ErrMsg) > 0 Then : ErrMsg = "Missing Param(s): " & ErrMsg : Else : _CrystalReport_AssignParams2 = True : End If
        ErrMsg = IIf(Len(StoredErrMsg) > 0, StoredErrMsg & "; ", "") & ErrMsg : Exit Function
L0:     ErrMsg &= "_CrystalReport_AssignParams2 Err " & Err.Number & ": " & Err.Description : ModuleLog(ErrMsg)
    End Function
    Friend Function _CrystalReport_AssignParams_SubReport(ByRef MainRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByVal SubreportName As String, ByRef InputParams As Specialized.NameValueCollection, ByRef SubRptParams As CrystalDecisions.Shared.ParameterFields, ByRef ErrMsg As String) As Boolean
        On Error GoTo L0
        ModuleLog("_CrystalReport_AssignParams_SubReport") : _CrystalReport_AssignParams_SubReport = False : Dim StoredErrMsg As String = ErrMsg : ErrMsg = ""
        For Each ParamField As CrystalDecisions.Shared.ParameterField In SubRptParams
            Dim ParamName As String = ParamField.Name
            If StrComp(ParamName, "@MyLoginID", CompareMethod.Text) = 0 OrElse StrComp(ParamName, "MyLoginID", CompareMethod.Text) = 0 Then
                MainRpt.SetParameterValue(ParamField.Name, GetCurrentLoginID, SubreportName)
            Else
                If Not InputParams.AllKeys.Contains(ParamName) Then
                    If Left(ParamName, 1) = "@" And InputParams.AllKeys.Contains(Mid(ParamName, 2)) Then : ParamName = Mid(ParamName, 2) : Else : ErrMsg &= IIf(Len(ErrMsg) > 0, ", ", "") & ParamName : ParamName = "" : End If
                End If
                If Len(ParamName) > 0 Then
                    Select Case LCase(NZStr(InputParams.Item(ParamName & "_DT")))
                        Case "date", "dt" : If StrComp(NZStr(InputParams.Item(ParamName)), "getdate", CompareMethod.Text) = 0 Then : MainRpt.SetParameterValue(ParamField.Name, Now, SubreportName) : Else : MainRpt.SetParameterValue(ParamField.Name, NZDate(InputParams.Item(ParamName)), SubreportName) : End If
                        Case "int" : If StrComp(LCase(NZStr(InputParams.Item(ParamName))), "@@loginid", CompareMethod.Text) = 0 Or StrComp(NZStr(InputParams.Item(ParamName)), "myloginid", CompareMethod.Text) = 0 Then : MainRpt.SetParameterValue(ParamField.Name, GetCurrentLoginID(), SubreportName) : Else : MainRpt.SetParameterValue(ParamField.Name, NZInt(InputParams.Item(ParamName)), SubreportName) : End If
                        Case "dbl" : MainRpt.SetParameterValue(ParamField.Name, NZDbl(InputParams.Item(ParamName)), SubreportName)
                        ' In the default case the collection value is passed as received, so
                        ' strings go through unconverted.
                        Case Else : If StrComp(LCase(NZStr(InputParams.Item(ParamName))), "@@loginid", CompareMethod.Text) = 0 Then : MainRpt.SetParameterValue(ParamField.Name, GetCurrentLoginID(), SubreportName) : Else : MainRpt.SetParameterValue(ParamField.Name, InputParams.Item(ParamName), SubreportName) : End If
                    End Select
                End If
            End If
        Next
        If Len(ErrMsg) > 0 Then : ErrMsg = "Missing Param(s): " & ErrMsg : Else : _CrystalReport_AssignParams_SubReport = True : End If
        ErrMsg = IIf(Len(StoredErrMsg) > 0, StoredErrMsg & "; ", "") & ErrMsg : Exit Function
L0:     ErrMsg &= "_CrystalReport_AssignParams_SubReport Err " & Err.Number & ": " & Err.Description : ModuleLog(ErrMsg)
    End Function
    ''' <summary>
    ''' Object-input form of the subreport assigner. Lookups follow _CrystalReport_AssignParams2,
    ''' and values are set through MainRpt as in _CrystalReport_AssignParams_SubReport.
    ''' </summary>
    Friend Function _CrystalReport_AssignParams_SubReport2(ByRef MainRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByVal SubreportName As String, ByRef InputParams As Object, ByRef SubRptParams As CrystalDecisions.Shared.ParameterFields, ByRef ErrMsg As String) As Boolean
        On Error GoTo L0
        ModuleLog("_CrystalReport_AssignParams_SubReport2") : _CrystalReport_AssignParams_SubReport2 = False : Dim StoredErrMsg As String = ErrMsg : ErrMsg = ""
        For Each ParamField As CrystalDecisions.Shared.ParameterField In SubRptParams
            Dim ParamName As String = ParamField.Name
            If StrComp(ParamName, "@MyLoginID", CompareMethod.Text) = 0 OrElse StrComp(ParamName, "MyLoginID", CompareMethod.Text) = 0 Then
                MainRpt.SetParameterValue(ParamField.Name, GetCurrentLoginID, SubreportName)
            Else
                If Not HasProperty(InputParams, ParamName) Then
                    If Left(ParamName, 1) = "@" And HasProperty(InputParams, Mid(ParamName, 2)) Then : ParamName = Mid(ParamName, 2) : Else : ErrMsg &= IIf(Len(ErrMsg) > 0, ", ", "") & ParamName : ParamName = "" : End If
                End If
                If Len(ParamName) > 0 Then
                    Select Case LCase(GetProperty(InputParams, ParamName & "_DT"))
                        Case "date", "dt" : If StrComp(GetProperty(InputParams, ParamName), "getdate", CompareMethod.Text) = 0 Then : MainRpt.SetParameterValue(ParamField.Name, Now, SubreportName) : Else : MainRpt.SetParameterValue(ParamField.Name, NZDate(GetProperty(InputParams, ParamName)), SubreportName) : End If
                        Case "int" : If StrComp(LCase(GetProperty(InputParams, ParamName)), "@@loginid", CompareMethod.Text) = 0 Or StrComp(GetProperty(InputParams, ParamName), "myloginid", CompareMethod.Text) = 0 Then : MainRpt.SetParameterValue(ParamField.Name, GetCurrentLoginID(), SubreportName) : Else : MainRpt.SetParameterValue(ParamField.Name, NZInt(GetProperty(InputParams, ParamName)), SubreportName) : End If
                        Case "dbl" : MainRpt.SetParameterValue(ParamField.Name, NZDbl(GetProperty(InputParams, ParamName)), SubreportName)
                        Case Else : If StrComp(LCase(GetProperty(InputParams, ParamName)), "@@loginid", CompareMethod.Text) = 0 Then : MainRpt.SetParameterValue(ParamField.Name, GetCurrentLoginID(), SubreportName) : Else : MainRpt.SetParameterValue(ParamField.Name, GetProperty(InputParams, ParamName), SubreportName) : End If
                    End Select
                End If
            End If
        Next
        ' Same result rule as the other assigners: any missing name makes the result False and is
        ' listed after the caller's earlier ErrMsg.
        If Len(ErrMsg) > 0 Then : ErrMsg = "Missing Param(s): " & ErrMsg : Else : _CrystalReport_AssignParams_SubReport2 = True : End If
        ErrMsg = IIf(Len(StoredErrMsg) > 0, StoredErrMsg & "; ", "") & ErrMsg : Exit Function
L0:     ErrMsg &= "_CrystalReport_AssignParams_SubReport2 Err " & Err.Number & ": " & Err.Description : ModuleLog(ErrMsg)
    End Function

    ''' <summary>
    ''' Points a loaded report at the given database. One ConnectionInfo object serves every table
    ''' and every viewer logon entry of this document; each subreport gets its own through the
    ''' recursive call. With IntegratedSecurity, the user name and password on that object are
    ''' blanked.
    ''' </summary>
    Private Sub _setCrystalReport(ByVal ServerName As String, ByVal DBName As String, ByVal IntegratedSecurity As Boolean, ByVal DBUsername As String, ByVal DBPassword As String, ByRef ObjRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef ObjCRV As CrystalDecisions.Web.CrystalReportViewer)
        On Error GoTo L0
        Dim CrConnectionObj As New CrystalDecisions.Shared.ConnectionInfo : CrConnectionObj.IntegratedSecurity = IntegratedSecurity : CrConnectionObj.DatabaseName = DBName : CrConnectionObj.ServerName = ServerName
        If IntegratedSecurity Then : CrConnectionObj.UserID = "" : CrConnectionObj.Password = ""
        Else : CrConnectionObj.UserID = DBUsername : CrConnectionObj.Password = DBPassword : End If
        For Each CrTbl As CrystalDecisions.CrystalReports.Engine.Table In ObjRpt.Database.Tables
            Dim CrTblLogonInfo As CrystalDecisions.Shared.TableLogOnInfo = CrTbl.LogOnInfo : CrTblLogonInfo.ConnectionInfo = CrConnectionObj : CrTbl.ApplyLogOnInfo(CrTblLogonInfo)
        Next
        ' The viewer's own logon list is updated as well as the document's tables, so both use the
        ' same connection settings.
        For Each CrLogonInfoObj As CrystalDecisions.Shared.TableLogOnInfo In ObjCRV.LogOnInfo : CrLogonInfoObj.ConnectionInfo = CrConnectionObj : Next
        ' Data source connections are set separately, through SetConnection and SetLogon with the
        ' server, database and credentials.
        For Each CrDSConnObj As CrystalDecisions.Shared.IConnectionInfo In ObjRpt.DataSourceConnections
            CrDSConnObj.SetConnection(ServerName, DBName, IntegratedSecurity) : CrDSConnObj.SetLogon(DBUsername, DBPassword) : CrDSConnObj.SetLogon(DBUsername, DBPassword)
        Next
        ' Subreports are processed with a Nothing viewer, so only the top-level document becomes
        ' the viewer's ReportSource.
        For Each CrSubRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument In ObjRpt.Subreports
            Call _setCrystalReport(ServerName, DBName, IntegratedSecurity, DBUsername, DBPassword, CrSubRpt, Nothing)
        Next
        If ObjCRV IsNot Nothing Then ObjCRV.ReportSource = ObjRpt
        Exit Sub
' Errors are logged but not passed back, so callers cannot tell from this sub whether every table
' was updated.
L0:     Dim ErrStr As String = "_setCrystalReport Err " & Err.Number & ": " & Err.Description : ModuleLog(ErrStr)
    End Sub
    ''' <summary>
    ''' Rewrites one Report Application Server table's connection. The "QE_LogonProperties" bag gets
    ''' the server, the catalog and a "True" or "False" integrated-security string. A new
    ''' ConnectionInfo is then created from a COM class ID, given the edited attributes, kind CRQE
    ''' and the credentials, and assigned back to the table. Property IDs are compared in lower
    ''' case, and each is logged at DebugInfo level.
    ''' </summary>
    Private Sub _SetTbl_ConnectionInfo(ByVal ServerName As String, ByVal DBName As String, ByVal IntegratedSecurity As Boolean, ByVal DBUsername As String, ByVal DBPassword As String, ByRef crTbl As CrystalDecisions.ReportAppServer.DataDefModel.Table)
        Dim crConnectionInfo As CrystalDecisions.ReportAppServer.DataDefModel.ConnectionInfo = crTbl.ConnectionInfo
        Dim crMainPropertyBag As CrystalDecisions.ReportAppServer.DataDefModel.PropertyBag = crConnectionInfo.Attributes
        Dim crInnerPropertyBag As CrystalDecisions.ReportAppServer.DataDefModel.PropertyBag = crMainPropertyBag("QE_LogonProperties")
        For Each crPropertyID As String In crInnerPropertyBag.PropertyIDs
            ModuleLog("zzz _setCrystalReport2 boInnerPropertyBag propID:" & crPropertyID & "; Value:" & crInnerPropertyBag(crPropertyID), SeverityLvl.DebugInfo, True, True)
            Select Case LCase(crPropertyID)
                Case "data source" : crInnerPropertyBag(crPropertyID) = ServerName : ModuleLog("zzz _setCrystalReport2 boInnerPropertyBag (AFTER SET) propID:" & crPropertyID & "; Value:" & crInnerPropertyBag(crPropertyID), SeverityLvl.DebugInfo, True, True)
                Case "initial catalog" : crInnerPropertyBag(crPropertyID) = DBName : ModuleLog("zzz _setCrystalReport2 boInnerPropertyBag (AFTER SET) propID:" & crPropertyID & "; Value:" & crInnerPropertyBag(crPropertyID), SeverityLvl.DebugInfo, True, True)
                Case "integrated security" : crInnerPropertyBag(crPropertyID) = IIf(IntegratedSecurity, "True", "False") : ModuleLog("zzz _setCrystalReport2 boInnerPropertyBag (AFTER SET) propID:" & crPropertyID & "; Value:" & crInnerPropertyBag(crPropertyID), SeverityLvl.DebugInfo, True, True)
            End Select
        Next
        For Each crPropertyID As String In crMainPropertyBag.PropertyIDs
            ModuleLog("zzz _setCrystalReport2 (PRE) boMainPropertyBag propID:" & crPropertyID & "; Value:" & crInnerPropertyBag(crPropertyID), SeverityLvl.DebugInfo, True, True)
            Select Case LCase(crPropertyID)
                Case "qe_logonproperties" : crMainPropertyBag(crPropertyID) = crInnerPropertyBag : ModuleLog("zzz _setCrystalReport2 boMainPropertyBag (AFTER SET) propID:" & crPropertyID & "; Value:" & crInnerPropertyBag(crPropertyID), SeverityLvl.DebugInfo, True, True)
                Case "qe_databasename" : crInnerPropertyBag(crPropertyID) = DBName : ModuleLog("zzz _setCrystalReport2 boMainPropertyBag (AFTER SET) propID:" & crPropertyID & "; Value:" & crInnerPropertyBag(crPropertyID), SeverityLvl.DebugInfo, True, True)
                Case "qe_serverdescription" : crInnerPropertyBag(crPropertyID) = ServerName : ModuleLog("zzz _setCrystalReport2 boMainPropertyBag (AFTER SET) propID:" & crPropertyID & "; Value:" & crInnerPropertyBag(crPropertyID), SeverityLvl.DebugInfo, True, True)
            End Select
        Next
        Dim crConnectionInfoGUID As New Guid("{0F0EEB0E-21BE-4BE8-98EB-79B21E5B4DA5}")
        ' The table receives the changes only when crTbl.ConnectionInfo is assigned at the end,
        ' after the new object's attributes, kind and credentials are in place.
        crConnectionInfo = Activator.CreateInstance(Type.GetTypeFromCLSID(crConnectionInfoGUID)) : crConnectionInfo.Attributes = crMainPropertyBag : crConnectionInfo.Kind = CrystalDecisions.ReportAppServer.DataDefModel.CrConnectionInfoKindEnum.crConnectionInfoKindCRQE
        If IntegratedSecurity Then : crConnectionInfo.UserName = "" : crConnectionInfo.Password = ""
        Else : crConnectionInfo.UserName = DBUsername : crConnectionInfo.Password = DBPassword : End If : crTbl.ConnectionInfo = crConnectionInfo
    End Sub
    ''' <summary>
    ''' Alternative setup through the Report Application Server model, which classifies each table
    ''' by ClassName. All three recognised kinds get new connection info through
    ''' _SetTbl_ConnectionInfo. Tables and stored procedures also get a qualified name of
    ''' DBName.dbo.Name, so table Orders in database Sales becomes Sales.dbo.Orders. VerifyDatabase
    ''' then runs, subreports are handled the same way, and only the top-level viewer is bound.
    ''' </summary>
    Private Sub _setCrystalReport2(ByVal ServerName As String, ByVal DBName As String, ByVal IntegratedSecurity As Boolean, ByVal DBUsername As String, ByVal DBPassword As String, ByRef ObjRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef ObjCRV As CrystalDecisions.Web.CrystalReportViewer)
        On Error GoTo L0
        For Each crTable As CrystalDecisions.ReportAppServer.DataDefModel.Table In ObjRpt.ReportClientDocument.DatabaseController.Database.Tables
            ModuleLog("zzz _setCrystalReport2 (PRE) Name:" & crTable.Name & "; QualifiedName:" & crTable.QualifiedName & "; ClassName:" & crTable.ClassName, SeverityLvl.DebugInfo, True, True)
            ' Tables whose ClassName matches none of the three cases are left unchanged.
            Select Case crTable.ClassName
                Case "CrystalReports.Table" : Dim crTbl As CrystalDecisions.ReportAppServer.DataDefModel.Table : Dim crTabledefGUID As New Guid("{0014F2C0-631B-4934-BE2C-93BDD100D898}") : crTbl = Activator.CreateInstance(Type.GetTypeFromCLSID(crTabledefGUID))
                    Call _SetTbl_ConnectionInfo(ServerName, DBName, IntegratedSecurity, DBUsername, DBPassword, crTable) : crTable.QualifiedName = DBName & ".dbo." & crTable.Name
                Case "CrystalReports.Procedure" : Dim crProc As CrystalDecisions.ReportAppServer.DataDefModel.Procedure : Dim crProcedureGUID As New Guid("{97FB6E99-2DDB-411E-8368-412795129429}") : crProc = Activator.CreateInstance(Type.GetTypeFromCLSID(crProcedureGUID))
                    Call _SetTbl_ConnectionInfo(ServerName, DBName, IntegratedSecurity, DBUsername, DBPassword, crTable) : crTable.QualifiedName = DBName & ".dbo." & crTable.Name
                Case "CrystalReports.CommandTable" : Dim crCommand As CrystalDecisions.ReportAppServer.DataDefModel.CommandTable : Dim crCommandTblGUID As New Guid("{C40F15E7-CD91-4EF1-8563-BE0D4D517A82}") : crCommand = Activator.CreateInstance(Type.GetTypeFromCLSID(crCommandTblGUID))
                    ' Command tables keep their SQL text; only their connection is replaced, and
                    ' the text is logged.
                    Call _SetTbl_ConnectionInfo(ServerName, DBName, IntegratedSecurity, DBUsername, DBPassword, crTable) : ModuleLog("zzz _setCrystalReport2 CommandText:" & CObj(crTable).CommandText.ToString, SeverityLvl.DebugInfo, True, True)
            End Select
            ModuleLog("zzz _setCrystalReport2 (POST) Name:" & crTable.Name & "; QualifiedName:" & crTable.QualifiedName & "; ClassName:" & crTable.ClassName, SeverityLvl.DebugInfo, True, True)
        Next
        ' Verification runs after all table changes of this document and before its subreports are
        ' processed.
        ObjRpt.VerifyDatabase()
        For Each CrSubRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument In ObjRpt.Subreports
            Call _setCrystalReport2(ServerName, DBName, IntegratedSecurity, DBUsername, DBPassword, CrSubRpt, Nothing)
        Next
        If ObjCRV IsNot Nothing Then ObjCRV.ReportSource = ObjRpt
        Exit Sub
L0:     Dim ErrStr As String = "_setCrystalReport2 Err " & Err.Number & ": " & Err.Description
        ModuleLog(ErrStr)
    End Sub

    ''' <summary>
    ''' Replaces a print template in one batch inside a transaction: any row with the same
    ''' TemplateID is deleted, then a new one is inserted. TemplateCode goes in as an NText
    ''' parameter. The transaction is committed and True returned only when a positive affected
    ''' count comes back. An exception is logged with the command text and gives False. Both
    ''' TemplateID and TemplateName must be non-empty.
    ''' </summary>
    Friend Function UpdateTemplate(ByVal TemplateID As String, ByVal TemplateName As String, ByRef TemplateCode As String) As Boolean
        Dim objConn As New SqlConnection : Dim cmd As New SqlCommand
        If Len(TemplateID) > 0 And Len(TemplateName) > 0 Then
            Try
                objConn = New SqlConnection(ConnStr) : cmd = New SqlCommand("IF EXISTS (SELECT TemplateID FROM tblPrintTemplates WHERE TemplateID=" & SQLQuotes(TemplateID, DBType.DBStringN) & ") DELETE FROM tblPrintTemplates WHERE TemplateID=" & SQLQuotes(TemplateID, DBType.DBStringN) & "; INSERT INTO tblPrintTemplates (TemplateID, TemplateName, TemplateCode) VALUES (" & SQLQuotes(TemplateID, DBType.DBStringN) & ", " & SQLQuotes(TemplateName, DBType.DBStringN) & ", @TemplateCode)", objConn)
                cmd.Parameters.Add("@TemplateCode", SqlDbType.NText) : cmd.Parameters("@TemplateCode").Value = TemplateCode : objConn.Open() : cmd.Transaction = objConn.BeginTransaction : If cmd.ExecuteNonQuery > 0 Then : cmd.Transaction.Commit() : UpdateTemplate = True : End If
            Catch ex As Exception : ModuleLog("UpdTemplate Err: " & cmd.CommandText & vbTab & "ErNo/Msg: " & Err.Number & "/" & Err.Description, SeverityLvl.ErrorNotify, False, False)
            Finally : objConn.Close() : cmd = Nothing : objConn = Nothing : End Try
        End If
    End Function
    ''' <summary>
    ''' Deletes through ExecSQLNonQuerySvc rather than ExecSQLNonQuery; True only when the helper
    ''' reports a positive count.
    ''' </summary>
    Friend Function DelTemplate(ByVal TemplateID As String) As Boolean
        If Len(TemplateID) > 0 Then : If ExecSQLNonQuerySvc("DELETE FROM tblPrintTemplates WHERE TemplateID=" & SQLQuotes(TemplateID, DBType.DBStringN), 240, False) > 0 Then : DelTemplate = True : End If : End If
    End Function
    ''' <summary>
    ''' Fetches the full report row. ApplyTargetFilter adds the session RecipientString condition;
    ''' pass False to read a report regardless of recipient. True when the helper returns a positive
    ''' count.
    ''' </summary>
    Friend Function GetReportData(ByVal ReportID As String, ByRef ReportTbl As DataTable, Optional ByVal ApplyTargetFilter As Boolean = True) As Boolean
        Dim SQL As String = "SELECT ReportID, Description, Target, ReportSrc, PrintTemplateID, PrintPaperID, PrintLandscape, PrintScale, ParamData, ReportName, DispOrder, DisplayCategory, NameCSS, DescCSS, PopupParams, ReportType FROM tblMainReports WHERE ReportID=" & SQLQuotes(ReportID, DBType.DBStringN)
        If ApplyTargetFilter Then SQL &= " AND " & NZStr(System.Web.HttpContext.Current.Session("RecipientString"), "")
        Return ExecSQLDR(SQL, ReportTbl, 240, False, "") > 0
    End Function
    ''' <summary>
    ''' Lists reports with their category name and CSS, joined on DisplayCategory. Rows are ordered
    ''' by category order and name, then by report order and name. Because the join is an inner
    ''' join, a report whose DisplayCategory has no category row is not listed.
    ''' </summary>
    Friend Function GetUserReportsList(ByRef ReportTbl As DataTable, Optional ByVal ApplyTargetFilter As Boolean = True, Optional ByVal ReportCategory As String = "") As Boolean
        Dim SQL As String = "SELECT tblMainReportCategories.CategoryName, tblMainReportCategories.CategoryCSS, tblMainReports.ReportID, tblMainReports.ReportType, tblMainReports.ReportName, tblMainReports.NameCSS, tblMainReports.Description, tblMainReports.DescCSS, tblMainReports.PopupParams, tblMainReports.DispOrder FROM tblMainReportCategories INNER JOIN tblMainReports ON tblMainReportCategories.Category = tblMainReports.DisplayCategory"
        Dim FilterStr As String = ""
        If Len(ReportCategory) > 0 Then FilterStr = "tblMainReports.DisplayCategory=" & SQLQuotes(ReportCategory, DBType.DBStringN)
        ' The filter is built from up to two parts. With category "HR" and the target filter on,
        ' the WHERE clause is the DisplayCategory test, then " AND ", then the session condition.
        ' With neither, no WHERE clause is added.
        If ApplyTargetFilter Then FilterStr = NZStr(IIf(Len(FilterStr) > 0, FilterStr & " AND ", ""), "") & NZStr(System.Web.HttpContext.Current.Session("RecipientString"), "")
        If Len(FilterStr) > 0 Then FilterStr = " WHERE " & FilterStr
        SQL &= FilterStr & " ORDER BY tblMainReportCategories.CategoryOrder, tblMainReportCategories.CategoryName, tblMainReports.DispOrder, tblMainReports.ReportName"
        Return ExecSQLDR(SQL, ReportTbl, 240, False, "") > 0
    End Function
    ''' <summary>
    ''' Lists all reports by description, optionally limited to the session's recipients; the WHERE
    ''' keyword is added only when ApplyTargetFilter is True.
    ''' </summary>
    Public Function GetReportList(ByRef ReportTbl As DataTable, Optional ByVal ApplyTargetFilter As Boolean = True) As Boolean
        Dim SQL As String = "SELECT ReportID, Description FROM tblMainReports"
        If ApplyTargetFilter Then SQL &= " WHERE " & NZStr(System.Web.HttpContext.Current.Session("RecipientString"), "")
        SQL &= " ORDER BY Description"
        Return ExecSQLDR(SQL, ReportTbl, 240, False, "") > 0
    End Function
    ''' <summary>
    ''' Lists the reports assigned to RptGroup in tblMainReportGroupings, ordered by description.
    ''' When ApplyTargetFilter is on, a report in the group but outside the session's recipients is
    ''' dropped.
    ''' </summary>
    Public Function GetGroupReports(ByVal RptGroup As String, ByRef ReportTbl As DataTable, Optional ByVal ApplyTargetFilter As Boolean = True) As Boolean
        Dim SQL As String = "SELECT tblMainReports.ReportID, tblMainReports.Description FROM tblMainReportGroupings INNER JOIN tblMainReports ON tblMainReportGroupings.ReportID = tblMainReports.ReportID " _
                            & "WHERE (tblMainReportGroupings.ReportGroup=" & SQLQuotes(RptGroup, DBType.DBStringN) & ")"
        If ApplyTargetFilter Then SQL &= " AND " & NZStr(System.Web.HttpContext.Current.Session("RecipientString"), "")
        SQL &= " ORDER BY Description"
        Return ExecSQLDR(SQL, ReportTbl, 240, False, "") > 0
    End Function
    ''' <summary>
    ''' Lists the page templates linked to a report through tblMainReportPageTmpls, taking ID and
    ''' description from tblMainReportPageTmpl. No recipient filter is applied here.
    ''' </summary>
    Public Function GetReportPageTemplates(ByVal ReportID As String, ByRef PageTmplTbl As DataTable) As Boolean
        Dim SQL As String = "SELECT tblMainReportPageTmpl.PageTemplateID, tblMainReportPageTmpl.Description FROM tblMainReportPageTmpls INNER JOIN tblMainReportPageTmpl ON tblMainReportPageTmpls.PageTemplateID = tblMainReportPageTmpl.PageTemplateID WHERE (tblMainReportPageTmpls.ReportID=" & SQLQuotes(ReportID, DBType.DBStringN) & ") ORDER BY tblMainReportPageTmpl.Description"
        Return ExecSQLDR(SQL, PageTmplTbl, 240, False, "") > 0
    End Function
    ''' <summary>
    ''' Saves a report definition, with an existence check on ReportID choosing UPDATE or INSERT.
    ''' ReportSrc goes in as an NText parameter, and the other fields are quoted or formatted
    ''' inline. PrintLandscape is stored as 1 or 0, matching the "&lt;&gt; 0" test in
    ''' RequestPrintReport2. Returns True when a row was affected. Errors are logged with the
    ''' command text and give False. An empty ReportID does nothing.
    ''' </summary>
    Friend Function UpdateReport(ByVal ReportID As String, ByVal ReportName As String, ByVal Description As String, ByVal Target As String, ByRef DisplayCategory As String, ByRef ReportSrc As String, ByVal PrintTemplateID As String, ByVal PrintPaperID As Integer, ByVal PrintLandscape As Boolean, ByVal PrintScale As Single, ByVal ParamData As String, ByVal DispOrder As Integer, ByVal PopupParams As String, ByVal ReportType As String) As Boolean
        Dim objConn As New SqlConnection : Dim cmd As New SqlCommand
        If Len(ReportID) > 0 Then
            If Len(NZStr(ExecSQLScalar("SELECT ReportID FROM tblMainReports WHERE ReportID=" & SQLQuotes(ReportID, DBType.DBStringN), 240, False, ""), "")) > 0 Then
                Try
                    ' Str formats PrintScale with "." as the decimal separator whatever the
                    ' culture, and puts a leading space before non-negative numbers, so 87.5 is
                    ' written as " 87.5".
                    objConn = New SqlConnection(ConnStr) : cmd = New SqlCommand("UPDATE tblMainReports SET ReportName=" & SQLQuotes(ReportName, DBType.DBStringN) & ", Description=" & SQLQuotes(Description, DBType.DBStringN) & ", Target=" & SQLQuotes(Target, DBType.DBStringN) & ", DisplayCategory=" & SQLQuotes(DisplayCategory, DBType.DBStringN) & ", ReportSrc=@ReportSrc, PrintTemplateID=" & SQLQuotes(PrintTemplateID, DBType.DBStringN) & ", PrintPaperID=" & PrintPaperID & ", PrintLandscape=" & NZStr(IIf(PrintLandscape, 1, 0), "") & ", PrintScale=" & Str(PrintScale) & ", ParamData=" & SQLQuotes(ParamData, DBType.DBStringN) & ", DispOrder=" & DispOrder & ", PopupParams=" & SQLQuotes(PopupParams, DBType.DBStringN) & ", ReportType=" & SQLQuotes(ReportType, DBType.DBStringN) & " WHERE ReportID=" & SQLQuotes(ReportID, DBType.DBStringN), objConn)
                    cmd.Parameters.Add("@ReportSrc", SqlDbType.NText) : cmd.Parameters("@ReportSrc").Value = ReportSrc : objConn.Open() : If cmd.ExecuteNonQuery > 0 Then : UpdateReport = True : End If
                Catch ex As Exception : ModuleLog("UpdateReport Err: " & cmd.CommandText & vbTab & "ErNo/Msg: " & Err.Number & "/" & Err.Description, SeverityLvl.ErrorNotify, False, False)
                Finally : objConn.Close() : cmd = Nothing : objConn = Nothing : End Try
            Else
                Try
                    objConn = New SqlConnection(ConnStr) : cmd = New SqlCommand("INSERT INTO tblMainReports (ReportID, ReportName, Description, Target, DisplayCategory, ReportSrc, PrintTemplateID, PrintPaperID, PrintLandscape, PrintScale, ParamData, DispOrder, PopupParams, ReportType) VALUES (" & SQLQuotes(ReportID, DBType.DBStringN) & ", " & SQLQuotes(ReportName, DBType.DBStringN) & ", " & SQLQuotes(Description, DBType.DBStringN) & ", " & SQLQuotes(Target, DBType.DBStringN) & ", " & SQLQuotes(DisplayCategory, DBType.DBStringN) & ", @ReportSrc, " & SQLQuotes(PrintTemplateID, DBType.DBStringN) & ", " & PrintPaperID & ", " & NZStr(IIf(PrintLandscape, 1, 0), "") & ", " & Str(PrintScale) & ", " & SQLQuotes(ParamData, DBType.DBStringN) & ", " & DispOrder & ", " & SQLQuotes(PopupParams, DBType.DBStringN) & ", " & SQLQuotes(ReportType, DBType.DBStringN) & ")", objConn)
                    cmd.Parameters.Add("@ReportSrc", SqlDbType.NText) : cmd.Parameters("@ReportSrc").Value = ReportSrc : objConn.Open() : If cmd.ExecuteNonQuery > 0 Then : UpdateReport = True : End If
                Catch ex As Exception : ModuleLog("UpdateReport Err: " & cmd.CommandText & vbTab & "ErNo/Msg: " & Err.Number & "/" & Err.Description, SeverityLvl.ErrorNotify, False, False)
                Finally : objConn.Close() : cmd = Nothing : objConn = Nothing : End Try
            End If
        End If
    End Function
    ''' <summary>
    ''' Removes the report row by ID; True only when the helper reports a positive count, and False
    ''' for an empty ID.
    ''' </summary>
    Friend Function DelReport(ByVal ReportID As String) As Boolean
        If Len(ReportID) > 0 Then : If ExecSQLNonQuery("DELETE FROM tblMainReports WHERE ReportID=" & SQLQuotes(ReportID, DBType.DBStringN), 240, False, "") > 0 Then : DelReport = True : End If : End If
    End Function
    ''' <summary>
    ''' Lists page templates, optionally filtered by the raw SQL condition in Filter.
    ''' CheckNaughtySQL screens the text first; when it flags the filter, no query runs and False is
    ''' returned. An empty Filter lists every template.
    ''' </summary>
    Public Function GetPageTemplates(ByRef PageTmplTbl As DataTable, Optional ByVal Filter As String = "") As Boolean
        If Not CheckNaughtySQL(Filter, True) Then
            Dim SQL As String = "SELECT PageTemplateID, Description FROM tblMainReportPageTmpl"
            If Len(Filter) > 0 Then SQL &= " WHERE " & Filter
            SQL &= " ORDER BY Description"
            Return ExecSQLDR(SQL, PageTmplTbl, 240, False, "") > 0
        End If
    End Function
    ''' <summary>
    ''' Insert-or-update for a page template, following the same pattern as UpdateReport. The
    ''' existence check picks the statement, and IncludeHTML and IncludeCSS go in as NText
    ''' parameters. These are the columns RequestPrintReport2 reads when printing with a page
    ''' template.
    ''' </summary>
    Friend Function UpdatePageTmpl(ByVal PageTemplateID As String, ByVal Description As String, ByVal IncludeHTML As String, ByRef IncludeCSS As String) As Boolean
        Dim objConn As New SqlConnection : Dim cmd As New SqlCommand
        If Len(PageTemplateID) > 0 Then
            If Len(NZStr(ExecSQLScalar("SELECT PageTemplateID FROM tblMainReportPageTmpl WHERE PageTemplateID=" & SQLQuotes(PageTemplateID, DBType.DBStringN), 240, False, ""), "")) > 0 Then
                Try
                    objConn = New SqlConnection(ConnStr) : cmd = New SqlCommand("UPDATE tblMainReportPageTmpl SET Description=" & SQLQuotes(Description, DBType.DBStringN) & ", IncludeHTML=@IncludeHTML, IncludeCSS=@IncludeCSS WHERE PageTemplateID=" & SQLQuotes(PageTemplateID, DBType.DBStringN), objConn)
                    cmd.Parameters.Add("@IncludeHTML", SqlDbType.NText) : cmd.Parameters("@IncludeHTML").Value = IncludeHTML : cmd.Parameters.Add("@IncludeCSS", SqlDbType.NText) : cmd.Parameters("@IncludeCSS").Value = IncludeCSS : objConn.Open() : If cmd.ExecuteNonQuery > 0 Then : UpdatePageTmpl = True : End If
                Catch ex As Exception : ModuleLog("UpdatePageTmpl Err: " & cmd.CommandText & vbTab & "ErNo/Msg: " & Err.Number & "/" & Err.Description, SeverityLvl.ErrorNotify, False, False)
                Finally : objConn.Close() : cmd = Nothing : objConn = Nothing : End Try
            Else
                Try
                    objConn = New SqlConnection(ConnStr) : cmd = New SqlCommand("INSERT INTO tblMainReportPageTmpl (PageTemplateID, Description, IncludeHTML, IncludeCSS) VALUES (" & SQLQuotes(PageTemplateID, DBType.DBStringN) & ", " & SQLQuotes(Description, DBType.DBStringN) & ", @IncludeHTML, @IncludeCSS)", objConn)
                    cmd.Parameters.Add("@IncludeHTML", SqlDbType.NText) : cmd.Parameters("@IncludeHTML").Value = IncludeHTML : cmd.Parameters.Add("@IncludeCSS", SqlDbType.NText) : cmd.Parameters("@IncludeCSS").Value = IncludeCSS : objConn.Open() : If cmd.ExecuteNonQuery > 0 Then : UpdatePageTmpl = True : End If
                Catch ex As Exception : ModuleLog("UpdatePageTmpl Err: " & cmd.CommandText & vbTab & "ErNo/Msg: " & Err.Number & "/" & Err.Description, SeverityLvl.ErrorNotify, False, False)
                Finally : objConn.Close() : cmd = Nothing : objConn = Nothing : End Try
            End If
        End If
    End Function
    ''' <summary>
    ''' Deletes a page template by ID; True only when the helper reports a positive count, and False
    ''' for an empty ID.
    ''' </summary>
    Friend Function DelPageTmpl(ByVal PageTemplateID As String) As Boolean
        If Len(PageTemplateID) > 0 Then : If ExecSQLNonQuery("DELETE FROM tblMainReportPageTmpl WHERE PageTemplateID=" & SQLQuotes(PageTemplateID, DBType.DBStringN), 240, False, "") > 0 Then : DelPageTmpl = True : End If : End If
    End Function

End Module
