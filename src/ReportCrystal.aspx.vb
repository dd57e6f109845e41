' Serves a Crystal Reports page. On Init it reads a report ID from the request, loads that report
' into ObjRpt and binds it to the viewer. It then does one of three things: returns the report's
' parameter definitions as JSON, exports the report in a requested format straight to the
' response, or sets up the interactive viewer. The output format and filename come first from a
' posted JSON "data" field and otherwise from request parameters. CleanOutViewer closes and
' disposes the report on Unload and before responses that end early.
Imports System.IO
Imports IGWebAppSecure
Imports System.Web
Imports Telerik.Web.UI
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Web

Public Class ReportCrystal
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Protected WithEvents CrystalReportViewer1 As Global.CrystalDecisions.Web.CrystalReportViewer

    ''' <summary>
    ''' Holds the loaded report that parameter assignment and export work on; CleanOutViewer closes
    ''' and releases it and sets it back to Nothing.
    ''' </summary>
    Public ObjRpt As ReportDocument = Nothing

    ''' <summary>
    ''' An empty ErrMsg after ProcessCR counts as success. A missing RID falls through and writes an
    ''' empty body.
    ''' </summary>
    Private Sub ReportCrystal_Init(sender As Object, e As EventArgs) Handles Me.Init
        Dim ErrMsg As String = ""

        Dim ReportID As String = Request.Params("RID")
        If Len(ReportID) > 0 Then
            ProcessCR(ReportID, "", ErrMsg)
            ' Exit paths in ProcessCR that leave ErrMsg empty also land here, so the page goes on
            ' to render normally.
            If Len(ErrMsg) <= 0 Then Exit Sub
        End If
        CleanOutViewer()
        Response.Clear()
        Response.Write(ErrMsg)
        Response.End()
    End Sub

    ''' <summary>
    ''' Loads a report by ID, or by path when no ID is given, and picks the output route. Failures
    ''' are reported only through ErrMsg; the only caller passes an empty path.
    ''' </summary>
    Private Sub ProcessCR(ReportID As String, ReportPath As String, ByRef ErrMsg As String)
        Dim AutoExecute As Boolean = False
        Dim JSONdata = Nothing
        Dim OutputFormat As String = Nothing
        Dim OutputFilename As String = Nothing
        ' A non-empty posted "data" form field is parsed as JSON and becomes the first source for
        ' OutputFormat and OutputFilename.
        If Len(modData.NZStr(Context.Request.Form("data"), "")) > 0 Then
            modJSON.PreprocessWebPart(Context, JSONdata, False, True, False) '4-16-2013 disable Sync
            AutoExecute = True
            OutputFormat = modJSON.GetProperty(JSONdata, "OutputFormat", False)
            OutputFilename = modJSON.GetProperty(JSONdata, "OutputFilename", False)
        Else : JSONdata = Nothing
        End If

        ' Falls back to the request parameter, for example when the JSON has no OutputFormat
        ' property or no "data" was posted.
        If Len(OutputFormat) = 0 Then OutputFormat = Request.Params("OutputFormat")
        ' The statements after the colon belong to the single-line If, so OutputFilename is ""
        ' rather than Nothing once this line has run.
        If Len(OutputFilename) = 0 Then OutputFilename = Request.Params("OutputFilename") : If OutputFilename Is Nothing Then OutputFilename = ""

        ' Writes a log row for every request with the report ID and path, before the report is
        ' loaded.
        ExecSQLNonQuery("INSERT INTO tblMainLogs (LogBy,LogModuleCategory,Details,NotifySeverityLvl) VALUES (" & GetCurrentLoginID() & ",N'CR Report'," & SQLQuotes("Process CR|" & ReportID & "|" & ReportPath, DBType.DBStringN) & ",200)", 240, False, "")

        ' The report ID takes priority over the path. If either init helper returns False, ErrMsg
        ' is left for Init to write to the response.
        If (Len(ReportID) > 0) Then
            'load report by value
            If Not CrystalReport_Init_RptID(ReportID, OutputFilename,
                                            ObjRpt, CrystalReportViewer1, ErrMsg) Then Exit Sub
        ElseIf Len(ReportPath) > 0 Then
            If Not CrystalReport_Init_RptPath(ReportPath, OutputFilename,
                                          ObjRpt, CrystalReportViewer1, ErrMsg) Then Exit Sub
        Else
            Exit Sub
        End If

        ' The title is the requested filename, or else the report's Description from
        ' tblMainReports. It is HTML-encoded because both values come from outside the page.
        If LCase(OutputFormat) <> "define" Then 'if define, we dont need to set a title
            If Len(OutputFilename) > 0 Then
                Page.Title = HttpUtility.HtmlEncode(OutputFilename)
            Else
                Dim rptDesc = NZStr(ExecSQLScalar("SELECT Description FROM tblMainReports WHERE ReportID=" & SQLQuotes(ReportID, DBType.DBStringN), 240, False, ""), "")

                Page.Title = HttpUtility.HtmlEncode(rptDesc)
            End If
        End If

        ' Prompting stays off unless the default viewer branch finds invalid parameters and turns
        ' it back on.
        CrystalReportViewer1.EnableParameterPrompt = False
        'Export section of code

        Select Case LCase(OutputFormat)
            ' Sends the parameter definitions as a JSON ParamList and ends the response without
            ' rendering the viewer.
            Case "define"
                ModuleLog("define", modLogging.SeverityLvl.ErrorNotify, False, False)
                Dim FinalData As New DataTable
                modWebPart.ProcessStrTokensGetDefinition(CrystalReport_GetParamDefinitions(ObjRpt.ParameterFields, ErrMsg), FinalData)
                CleanOutViewer()
                Dim DynamicRet As Object = New Dynamic.ExpandoObject
                DynamicRet.ParamList = New modJSON.JSONRetTbl(FinalData, False, False)
                modJSON.SendJSON_Dynamic(modJSON.ResultCodes.Success, "", DynamicRet, True, True)
                Response.End()
            ' HTML is exported to a temporary file under PrintLogDir with a new GUID name, so
            ' concurrent requests never share a file. The file is streamed to the client and then
            ' deleted.
            Case "html", "htm"
                ModuleLog("html/htm", modLogging.SeverityLvl.ErrorNotify, False, False)
                If Not CrystalReport_AssignParams_RptNSub(ObjRpt, Request.Params, JSONdata,
                                                      ErrMsg) Then Exit Sub

                OutputFilename = PrintLogDir & "\" & (System.Guid.NewGuid.ToString) & ".htm"
                If File.Exists(OutputFilename) Then File.Delete(OutputFilename)
                ObjRpt.ExportToDisk(ExportFormatType.HTML40, OutputFilename)
                'create a file to export data instead of direct instance. Note copy file will hog server resources
                ObjRpt.Close()
                Response.Clear()
                Response.WriteFile(OutputFilename)
                Response.Flush()
                Response.Close()
                ' Removes the temporary export once it has been written to the client.
                If File.Exists(OutputFilename) Then File.Delete(OutputFilename)

                CleanOutViewer()
                Response.End()
            ' Each export format assigns parameters from the request and JSON first; if that
            ' fails, the method exits with ErrMsg set. Passing False writes the file inline rather
            ' than as an attachment, named OutputFilename.
            Case "pdf"
                ModuleLog("pdf", modLogging.SeverityLvl.ErrorNotify, False, False)
                If Not CrystalReport_AssignParams_RptNSub(ObjRpt, Request.Params, JSONdata,
                                                      ErrMsg) Then Exit Sub
                ObjRpt.ExportToHttpResponse(ExportFormatType.PortableDocFormat, Response, False, OutputFilename)
            Case "xls", "xlsx"
                ModuleLog("xls/xlsx", modLogging.SeverityLvl.ErrorNotify, False, False)
                If Not CrystalReport_AssignParams_RptNSub(ObjRpt, Request.Params, JSONdata,
                                                      ErrMsg) Then Exit Sub
                ObjRpt.ExportToHttpResponse(ExportFormatType.Excel, Response, False, OutputFilename)
            ' The _r formats export Excel as record-style data instead of the formatted page
            ' layout.
            Case "xls_r", "xlsx_r"
                ModuleLog("xls_r/xlsx_r", modLogging.SeverityLvl.ErrorNotify, False, False)
                If Not CrystalReport_AssignParams_RptNSub(ObjRpt, Request.Params, JSONdata,
                                                      ErrMsg) Then Exit Sub
                ObjRpt.ExportToHttpResponse(ExportFormatType.ExcelRecord, Response, False, OutputFilename)
            Case "doc", "docx"
                ModuleLog("doc/docx", modLogging.SeverityLvl.ErrorNotify, False, False)
                If Not CrystalReport_AssignParams_RptNSub(ObjRpt, Request.Params, JSONdata,
                                                      ErrMsg) Then Exit Sub
                ObjRpt.ExportToHttpResponse(ExportFormatType.WordForWindows, Response, False, OutputFilename)
            Case "csv"
                ModuleLog("csv", modLogging.SeverityLvl.ErrorNotify, False, False)
                If Not CrystalReport_AssignParams_RptNSub(ObjRpt, Request.Params, JSONdata,
                                                      ErrMsg) Then Exit Sub
                ObjRpt.ExportToHttpResponse(ExportFormatType.CharacterSeparatedValues, Response, False, OutputFilename)
            Case "xml"
                ModuleLog("xml", modLogging.SeverityLvl.ErrorNotify, False, False)
                If Not CrystalReport_AssignParams_RptNSub(ObjRpt, Request.Params, JSONdata,
                                                      ErrMsg) Then Exit Sub
                ObjRpt.ExportToHttpResponse(ExportFormatType.Xml, Response, False, OutputFilename)
            ' Any other format, including an empty one, renders the interactive viewer.
            Case Else 'no print option
                ModuleLog("default CR UI", modLogging.SeverityLvl.ErrorNotify, False, False)

                ' The toggle button for the parameter panel is shown when a non-empty ParamPanel
                ' request parameter is present.
                Dim bShowParamPanel As Boolean = Len(Request.Params("ParamPanel")) > 0
                'set parameters that are used in rest of report
                If CrystalReportViewer1.ParameterFieldInfo IsNot Nothing AndAlso CrystalReportViewer1.ParameterFieldInfo.Count > 0 Then
                    ' If parameters from the request cannot be assigned, the prompt and panel are
                    ' turned on so the user can enter the values.
                    If Not _CrystalReport_AssignParams(Request.Params, CrystalReportViewer1.ParameterFieldInfo, "") Then
                        'show param panel if invalid param
                        CrystalReportViewer1.EnableParameterPrompt = True
                        bShowParamPanel = True
                    End If
                End If
                CrystalReportViewer1.HasZoomFactorList = True

                CrystalReportViewer1.EnableDrillDown = True

                CrystalReportViewer1.HasToggleParameterPanelButton = bShowParamPanel
                CrystalReportViewer1.DisplayStatusbar = True
                CrystalReportViewer1.EnableDrillDown = True
                CrystalReportViewer1.HasRefreshButton = True
                'Set the ReuseParameterValuesOnRefresh property to "true"
                CrystalReportViewer1.ReuseParameterValuesOnRefresh = True
                ' Refreshes only on the first load. Postbacks keep their values through
                ' ReuseParameterValuesOnRefresh.
                If Not IsPostBack Then CrystalReportViewer1.RefreshReport()
        End Select

    End Sub

    ''' <summary>
    ''' Process message when RPT runs into error
    ''' </summary>
    Private Sub CrystalReportViewer1_Error(source As Object, e As CrystalDecisions.Web.ErrorEventArgs) Handles CrystalReportViewer1.[Error]
        ' Only logs the viewer's error and leaves the response unchanged.
        ModuleLog("ReportCrystal.aspx CrystalReportViewer1_Error: " & e.ErrorMessage, modLogging.SeverityLvl.ErrorNotify, False, False)
    End Sub

    ''' <summary>
    ''' On Error Resume Next lets cleanup continue if a Close or Dispose throws. Both the field and
    ''' the viewer's source are closed even if they hold the same document. GC.Collect then forces
    ''' the released report objects to be collected.
    ''' </summary>
    Private Sub CleanOutViewer()
        On Error Resume Next
        If ObjRpt IsNot Nothing Then
            ObjRpt.Close()
            CType(ObjRpt, System.ComponentModel.Component).Dispose()
            ObjRpt = Nothing
        End If
        If CrystalReportViewer1.ReportSource IsNot Nothing Then
            CType(CrystalReportViewer1.ReportSource, ReportDocument).Close()
            CType(CType(CrystalReportViewer1.ReportSource, ReportDocument), System.ComponentModel.Component).Dispose()
            CrystalReportViewer1.ReportSource = Nothing
        End If
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Runs after every request so the report documents are released even when no error path called
    ''' CleanOutViewer.
    ''' </summary>
    Private Sub ReportCrystal_Unload(ByVal sender As [Object], ByVal e As EventArgs) Handles Me.Unload
        'Unload objects in memory
        CleanOutViewer()
    End Sub

End Class
