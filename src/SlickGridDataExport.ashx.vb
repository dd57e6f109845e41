Imports System.Web
Imports System.Web.SessionState

Imports SyveVex.modData
Imports SyveVex.modJSON
Imports SyveVex.modExport
Imports SyveVex.modMainTblCols
Imports SyveVex.modGrid
Imports SyveVex.modLogging
Imports SyveVex.modMain
Imports SyveVex.modWebPart
Public Class SlickGridDataExport
    Implements System.Web.IHttpHandler, IReadOnlySessionState
    ''' <summary>
    ''' Column list for the module's grid, filled per request in ProcessRequest and passed on to
    ''' token processing. An empty list means the user has no grid access and the request ends.
    ''' </summary>
    Private DbColNames As String = ""
    ''' <summary>
    ''' Message out of GetModuleSlickGridColNames. The status-row branches below declare their own
    ''' local RetMsg and do not touch this field.
    ''' </summary>
    Private RetMsg As String = ""
    Const Debug As Boolean = False

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        On Error GoTo Err_Handler

        Dim oDoc As Object = Nothing
        ' A False result ends the request with no further output from this handler. oDoc is filled
        ' here and supplies ModKey and the Filename property later.
        Dim bRet As Boolean = PreprocessWebPart(context, oDoc, True, False, False)
        If bRet = False Then Exit Sub

        Dim bDefine As Boolean = False
        Dim WebPartQS As String = modData.NZStr(context.Items("WebPartQS"), "")
        If Len(WebPartQS) > 0 Then
            ' Define mode is on when "Define" follows a "?" or "&" anywhere in the web part query
            ' string, in any case. For example "?id=3&define=1" matches.
            If InStr(WebPartQS, "?Define", CompareMethod.Text) > 0 OrElse
                InStr(WebPartQS, "&Define", CompareMethod.Text) > 0 Then
                bDefine = True
            End If
        End If

        Dim DefaultModKey As String = oDoc.ModKey
        DbColNames = GetModuleSlickGridColNames(DefaultModKey, RetMsg)
        If Len(DbColNames) <= 0 Then
            EndErr("No access to grid columns.")
            Exit Sub
        End If

        Dim rawSQL As String = WebPartParam(context, "PartSQL")
        If Len(rawSQL) <= 0 Then    'Untill these are fixed, alternate is to __Action
            rawSQL = WebPartParam(context, "Action")
        End If
        ' In Define mode no query runs. The token definitions found in the SQL text go back as a
        ' JSON parameter list, in a fresh ExpandoObject that replaces oDoc.
        If bDefine = True Then
            Dim dtParamDefns As New DataTable
            ProcessStrTokensGetDefinition(rawSQL, dtParamDefns)
            oDoc = New System.Dynamic.ExpandoObject
            oDoc.ParamList = New JSONRetTbl(dtParamDefns, False, False)
            SendJSON_Dynamic(ResultCodes.Success, "", oDoc, False, True)
            Exit Sub
        Else
            ' An empty result means the token text could not be turned into SQL. The raw text is
            ' logged and the response ends.
            Dim ExecSQL As String = modWebPart.ProcessStrTokensSlickGrid(rawSQL, oDoc, DefaultModKey, DbColNames)
            If Len(ExecSQL) <= 0 Then
                modMain.ModuleLog("Error in BCMain.SlickGridDataExport.ashx.ProcessRequest() : Invalid query format : " & rawSQL, SeverityLvl.ErrorNotify, False, False)
                EndErr("Invalid query format....")
                Exit Sub
            End If

            Dim ds As DataSet = Nothing
            ' The file name comes from the request's Filename parameter, then the document's
            ' Filename property, then "Export.xlsx".
            Dim FileName As String = context.Request.Params("Filename")
            If Len(FileName) = 0 Then
                GetProperty(oDoc, "Filename", FileName, True)
            End If
            If Len(FileName) = 0 Then FileName = "Export.xlsx"
            FileName = Replace(FileName, "{{ddmmyyyy}}", Format(Now, "ddMMyyyy"), , , CompareMethod.Text)
            FileName = Replace(FileName, "{{yyyymmdd}}", Format(Now, "yyyyMMdd"), , , CompareMethod.Text)
            FileName = Replace(FileName, "{{hhmmss}}", Format(Now, "HHmmss"), , , CompareMethod.Text)
            FileName = Replace(FileName, "{{hhmm}}", Format(Now, "HHmm"), , , CompareMethod.Text)
            FileName = Replace(FileName, "{{@@LoginID}}", IGWebAppSecure.Main.GetCurrentLoginID(), , , CompareMethod.Text)    'For security data rows
            FileName = Replace(FileName, "{{@@Username}}", IGWebAppSecure.Main.GetCurrentUserName(), , , CompareMethod.Text)    '... return UserID/Name
            ' Only .txt, .csv and .xlsx are kept. Any other name gets ".xlsx" appended, so
            ' "Report.pdf" becomes "Report.pdf.xlsx".
            If Not FileName.EndsWith(".txt", StringComparison.InvariantCultureIgnoreCase) AndAlso Not FileName.EndsWith(".csv", StringComparison.InvariantCultureIgnoreCase) AndAlso Not FileName.EndsWith(".xlsx", StringComparison.InvariantCultureIgnoreCase) Then FileName &= ".xlsx"

            ' A negative result is a failed execution, handled in the Else branch at the end.
            Dim ecRet As Integer = modData.ExecSQLDR(ExecSQL, ds, 0, False, "")
            If ecRet >= 0 Then
                Dim cntTabs As Integer = ds.Tables.Count
                If cntTabs = 0 Then
                    modMain.ModuleLog("Error in BCMain.SlickGridDataExport.ashx.ProcessRequest() : No tables returned for query : " & ExecSQL, SeverityLvl.ErrorNotify, False, False)
                    EndErr("Invalid query format..")
                    Exit Sub
                End If
                Dim dt1 As DataTable = ds.Tables(0)
                ' One table with one row can be a status reply instead of data. In both recognised
                ' shapes EndErr ends the response, so nothing gets exported. A single row with any
                ' other columns falls through and is exported as normal.
                If (ds.Tables.Count = 1) AndAlso (dt1.Rows.Count = 1) Then
                    ' Status shape one: a non-empty RetMsg is shown as is. Otherwise a non-zero
                    ' Success shows the completion text, and zero or null shows the generic error.
                    If (dt1.Columns.Count = 2) AndAlso (dt1.Columns.Contains("RetMsg")) AndAlso (dt1.Columns.Contains("Success")) Then
                        Dim RetMsg As String = modData.NZStr(dt1.Rows(0)("RetMsg"), "")
                        If Len(RetMsg) > 0 Then
                            EndErr(RetMsg)
                        Else
                            If modData.NZInt(dt1.Rows(0)("Success"), 0) <> 0 Then
                                EndErr("Run completed successfully. You may now close this window.")
                            Else
                                EndErr("An error occurred but no details were provided. Please check with your administrator.")
                            End If
                        End If
                    ElseIf (dt1.Columns.Count = 3) AndAlso (dt1.Columns.Contains("RetVal")) AndAlso (dt1.Columns.Contains("RetMsg")) AndAlso (dt1.Columns.Contains("RetData")) Then
                        ' Status shape two: RetData is appended to the message. For example RetMsg
                        ' "Done" and RetData "42" give "Done<br/>" plus a line break plus "Data:
                        ' 42". Only an empty combined message reaches the RetVal check, where -1
                        ' means success.
                        Dim RetData As String = modData.NZStr(dt1.Rows(0)("RetData"), "")
                        Dim RetMsg As String = modData.NZStr(dt1.Rows(0)("RetMsg"), "")
                        If Len(RetData) > 0 Then RetMsg = IIf(Len(RetMsg) > 0, RetMsg & "<br/>" & vbCrLf, "") & "Data: " & RetData
                        If Len(RetMsg) > 0 Then
                            EndErr(RetMsg)
                        Else
                            If modData.NZInt(dt1.Rows(0)("RetVal"), 0) = -1 Then
                                EndErr("Run completed successfully. You may now close this window.")
                            Else
                                EndErr("An error occurred but no details were provided. Please check with your administrator.")
                            End If
                        End If
                    End If
                End If
                ' If the first table has both ExportFilename and SN1 columns, it is treated as a
                ' control row rather than data. Its first row supplies the file name and the sheet
                ' names for the tables after it.
                If dt1.Columns.Contains("ExportFilename") And dt1.Columns.Contains("SN1") Then  'check the ExportFilename & SN1
                    If Len(modData.NZStr(dt1.Rows(0)("ExportFilename"), "")) > 0 Then
                        FileName = modData.NZStr(dt1.Rows(0)("ExportFilename"), "")
                        FileName = Replace(FileName, "{{ddmmyyyy}}", Format(Now, "ddMMyyyy"), , , CompareMethod.Text)
                        FileName = Replace(FileName, "{{yyyymmdd}}", Format(Now, "yyyyMMdd"), , , CompareMethod.Text)
                        FileName = Replace(FileName, "{{hhmmss}}", Format(Now, "HHmmss"), , , CompareMethod.Text)
                        FileName = Replace(FileName, "{{hhmm}}", Format(Now, "HHmm"), , , CompareMethod.Text)
                        FileName = Replace(FileName, "{{@@LoginID}}", IGWebAppSecure.Main.GetCurrentLoginID(), , , CompareMethod.Text)    'For security data rows
                        FileName = Replace(FileName, "{{@@Username}}", IGWebAppSecure.Main.GetCurrentUserName(), , , CompareMethod.Text)    '... return UserID/Name
                        If Not FileName.EndsWith(".txt", StringComparison.InvariantCultureIgnoreCase) AndAlso Not FileName.EndsWith(".csv", StringComparison.InvariantCultureIgnoreCase) AndAlso Not FileName.EndsWith(".xlsx", StringComparison.InvariantCultureIgnoreCase) Then FileName &= ".xlsx"
                    End If
                    ' Table lp is named from the control row's SN<lp> column, then the SN<lp>
                    ' query string value, then "Sheet<lp>". Names over 31 characters are cut to
                    ' their first 30.
                    For lp As Integer = 1 To ds.Tables.Count - 1 'Skip first table
                        Dim dt As DataTable = ds.Tables(lp)
                        Dim SN As String
                        If dt1.Columns.Contains("SN" & CStr(lp)) Then
                            SN = modData.NZStr(dt1.Rows(0)("SN" & CStr(lp)), "")
                        Else
                            SN = context.Request.QueryString("SN" & CStr(lp))
                        End If
                        If Len(SN) = 0 Then
                            SN = "Sheet" & CStr(lp)
                        End If
                        If Len(SN) > 31 Then SN = Left(SN, 30)
                        dt.TableName = SN
                        dt.AcceptChanges()
                    Next
                    ' The control table is removed so only the data tables are sent. The table
                    ' that was at index 1 becomes index 0, and its name is the one tested by the
                    ' format branches below.
                    ds.Tables.RemoveAt(0)
                Else
                    ' Without a control table, every table is exported. Sheet names are numbered
                    ' from 1, taken from the SN<n> query string values or defaulting to
                    ' "Sheet<n>".
                    Dim lp As Integer = 0
                    For Each dt As DataTable In ds.Tables
                        lp = lp + 1
                        Dim SN As String = context.Request.QueryString("SN" & CStr(lp))
                        If Len(SN) = 0 Then
                            SN = "Sheet" & CStr(lp)
                        End If
                        If Len(SN) > 31 Then SN = Left(SN, 30)
                        dt.TableName = SN
                        dt.AcceptChanges()
                    Next
                End If
                ' The output format follows the final file extension. For .txt and .csv, a first
                ' sheet whose name contains "No_Column_Names" turns the third argument to False.
                If FileName.EndsWith(".txt", StringComparison.InvariantCultureIgnoreCase) Then
                    SendTXT(ds, FileName, Not ds.Tables(0).TableName.Contains("No_Column_Names"), vbTab)
                ElseIf FileName.EndsWith(".csv", StringComparison.InvariantCultureIgnoreCase) Then
                    SendCSV(ds, FileName, Not ds.Tables(0).TableName.Contains("No_Column_Names"))
                Else
                    SendXLSX(ds, FileName)
                End If
            Else
                modMain.ModuleLog("Error in BCMain.SlickGridDataExport.ashx.ProcessRequest() : Invalid query format : " & ExecSQL, SeverityLvl.ErrorNotify, False, False)
                EndErr("Invalid query format...")
                Exit Sub
            End If
        End If
        Exit Sub
Err_Handler:
        ' Response.End inside EndErr raises ThreadAbortException. Skipping it here stops a normal
        ' early end from being logged and overwritten with the retry message.
        If TypeOf Err.GetException() Is System.Threading.ThreadAbortException Then Exit Sub
        modMain.ModuleLog("Error in BCMain.SlickGridDataExport.ashx.ProcessRequest() : " & CStr(Err.Number) & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotify, False, False)
        EndErr("Error-Please retry. If this happens again, please inform support.")
    End Sub

    ''' <summary>
    ''' False gives each request its own instance, so the per-request fields DbColNames and RetMsg
    ''' are not shared between requests.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Clears any buffered output, writes the message as the whole response body and ends it.
    ''' Response.End raises ThreadAbortException, so no caller code after EndErr runs, and the
    ''' handler at Err_Handler exits quietly for that exception.
    ''' </summary>
    Private Sub EndErr(ByVal ErrMsg As String)
        HttpContext.Current.Response.ClearContent()
        HttpContext.Current.Response.Write(ErrMsg)
        HttpContext.Current.Response.End()
    End Sub

End Class
