Imports Microsoft.VisualBasic
Imports System
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web
Imports System.Web.SessionState
Imports System.Data.SqlClient
Imports System.Data
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Math
Imports IGWebAppSecure.Main


''' <summary>
''' Serves a data export over HTTP: it resolves the requested source, builds or receives the SQL to
''' run, and streams the result as a TXT, CSV or XLSX download. ProcessRequest looks up whether the
''' source is a table, view or stored procedure and hands it to ProcessViewOrTable, ProcessSP or
''' ProcessTokenSQL. Each of these either writes a JSON definition response itself or fills the
''' ByRef SQL string. ProcessRequest then runs that SQL and checks for single-row status results,
''' which it answers with SendText. Otherwise it names each result table as a sheet and picks the
''' output writer from the filename extension.
''' </summary>
Public Class ExportXLSX
    Implements System.Web.IHttpHandler, System.Web.SessionState.IReadOnlySessionState

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' Errors raised here and in the helper subs, which have no handlers of their own, all jump
        ' to ProcessRequestError. That includes the Err.Raise calls that reject bad columns.
        On Error GoTo ProcessRequestError

        Dim JSONPayloadDict As Object = Nothing
        ' A False result ends the request at once, before anything is read from the payload.
        If Not PreprocessWebPart(context, JSONPayloadDict, True, False) Then
            Exit Sub
        End If

        Dim boolDefinition As Boolean = False
        Dim strWebPartQS As String = NZStr(context.Items.Item("WebPartQS"), "")
        If Len(strWebPartQS) > 0 Then
            ' Definition mode is switched on by a Define parameter anywhere in the part's query
            ' string, matched case-insensitively. Because InStr matches prefixes, "&Defined" also
            ' counts.
            If InStr(strWebPartQS, "?Define", CompareMethod.Text) > 0 OrElse InStr(strWebPartQS, "&Define", CompareMethod.Text) > 0 Then
                boolDefinition = True
            End If
        End If

        Dim strRetData As String
        Dim strRetMsg As String
        ' PartSQL takes precedence, and Action is only a fallback when PartSQL is empty.
        Dim strSQLBase As String = WebPartParam(context, "PartSQL")
        If Len(strSQLBase) = 0 Then
            strSQLBase = WebPartParam(context, "Action")
        End If


        Dim objType As String = ""
        Dim strCheckSQL As String
        ' Only text of up to 128 characters is looked up as a database object. Longer text leaves
        ' objType empty, so it is always handled as token SQL.
        If Len(strSQLBase) <= 128 Then
            strCheckSQL = "SELECT [dbo].[fnMain_CheckDBObjectExistsType](" & SQLQuotes(strSQLBase, DBType.DBStringN) & ") AS ExistsType"
            objType = Trim(NZStr(ExecSQLScalar(strCheckSQL), ""))
        End If


        Dim strSQL As String
        strSQL = ""
        ' U and V go to the column-validated table/view builder and P goes to the stored-procedure
        ' path. Any other code, including an empty one, treats the text as token SQL.
        If objType = "U" OrElse objType = "V" Then
            ProcessViewOrTable(strSQLBase, boolDefinition, JSONPayloadDict, strSQL)
        ElseIf objType = "P" Then
            ProcessSP(strSQLBase, boolDefinition, JSONPayloadDict, strSQL)
        Else
            ProcessTokenSQL(strSQLBase, boolDefinition, JSONPayloadDict, strSQL)
        End If

        ' In definition mode the chosen builder has already written the JSON response.
        If boolDefinition Then
            ' handled in the code process
        Else
            ' An empty SQL string means the builder produced nothing to run. For a table or view
            ' this happens when SelectCols names no columns.
            If Len(strSQL) > 0 Then
                Dim strFilename As String

                ' The filename comes from the request parameters first, then from the JSON
                ' payload, then falls back to Export.xlsx.
                strFilename = context.Request.Params("Filename")
                If Len(strFilename) = 0 Then
                    GetProperty(JSONPayloadDict, "Filename", strFilename)
                End If
                If Len(strFilename) = 0 Then strFilename = "Export.xlsx"
                ' Placeholders are replaced case-insensitively with the current local time and the
                ' current login and user name. For example, {{hhmm}} becomes four digits of
                ' 24-hour time.
                strFilename = Replace(strFilename, "{{ddmmyyyy}}", Format(Now(), "ddMMyyyy"), , , CompareMethod.Text)
                strFilename = Replace(strFilename, "{{yyyymmdd}}", Format(Now(), "yyyyMMdd"), , , CompareMethod.Text)
                strFilename = Replace(strFilename, "{{hhmmss}}", Format(Now(), "HHmmss"), , , CompareMethod.Text)
                strFilename = Replace(strFilename, "{{hhmm}}", Format(Now(), "HHmm"), , , CompareMethod.Text)
                strFilename = Replace(strFilename, "{{@@LoginID}}", GetCurrentLoginID(), , , CompareMethod.Text)
                strFilename = Replace(strFilename, "{{@@Username}}", GetCurrentUserName(), , , CompareMethod.Text)
                ' Only .txt, .csv and .xlsx are kept as they are; anything else gets .xlsx
                ' appended, so "Data.xls" becomes "Data.xls.xlsx".
                If Not (strFilename.EndsWith(".txt", StringComparison.InvariantCultureIgnoreCase) OrElse strFilename.EndsWith(".csv", StringComparison.InvariantCultureIgnoreCase) OrElse strFilename.EndsWith(".xlsx", StringComparison.InvariantCultureIgnoreCase)) Then
                    strFilename &= ".xlsx"
                End If

                Dim rtn As Integer
                Dim ds As DataSet = Nothing
                rtn = ExecSQLDR(strSQL, ds)
                ' A negative return marks a failed query. The invalid-query messages differ only
                ' in their trailing dots, which tells apart the check that produced each one.
                If rtn >= 0 Then
                    If ds.Tables.Count = 0 Then
                        ModuleLog("Error in BCMain.ExportXLSX.ashx.ProcessRequest() : No tables returned for query : " & strSQL, modLogging.SeverityLvl.ErrorNotify)
                        SendText("Invalid query format..")
                        Exit Sub
                    End If
                    Dim dt0 As DataTable = ds.Tables(0)

                    ' A single table with a single row is checked for a status shape. SendText
                    ' ends the response, so a matching status stops the export. A single row with
                    ' any other columns falls through and is exported.
                    If ds.Tables.Count = 1 AndAlso dt0.Rows.Count = 1 Then
                        ' Two-column shape: a non-empty RetMsg is shown as it is. Otherwise a
                        ' non-zero Success reports success and zero reports an unexplained error.
                        If dt0.Columns.Count = 2 AndAlso dt0.Columns.Contains("RetMsg") AndAlso dt0.Columns.Contains("Success") Then
                            strRetMsg = NZStr(dt0.Rows(0)("RetMsg"), "")
                            If Len(strRetMsg) > 0 Then
                                SendText(strRetMsg)
                            ElseIf NZInt(dt0.Rows(0)("Success"), 0) <> 0 Then
                                SendText("Run completed successfully. You may now close this window.")
                            Else
                                SendText("An error occurred but no details were provided. Please check with your administrator.")
                            End If
                        ElseIf dt0.Columns.Count = 3 AndAlso dt0.Columns.Contains("RetVal") AndAlso dt0.Columns.Contains("RetMsg") AndAlso dt0.Columns.Contains("RetData") Then
                            strRetMsg = NZStr(dt0.Rows(0)("RetMsg"), "")
                            strRetData = NZStr(dt0.Rows(0)("RetData"), "")
                            If Len(strRetData) > 0 Then
                                strRetMsg = IIf(Len(strRetMsg) > 0, strRetMsg & "<br/>" & vbCrLf, "") & "Data: " & strRetData
                            End If
                            If Len(strRetMsg) > 0 Then
                                SendText(strRetMsg)
                            ElseIf NZInt(dt0.Rows(0)("RetVal"), 0) = -1 Then
                                SendText("Run completed successfully. You may now close this window.")
                            Else
                                SendText("An error occurred but no details were provided. Please check with your administrator.")
                            End If
                        End If
                    End If

                    ' A first table with ExportFilename and SN1 columns is a control table that
                    ' names the file and the sheets for the tables after it. Its first row is
                    ' read, so it must have at least one row.
                    If dt0.Columns.Contains("ExportFilename") And dt0.Columns.Contains("SN1") Then
                        ' A non-empty ExportFilename replaces the earlier filename and gets the
                        ' same placeholder and extension handling.
                        If Len(NZStr(dt0.Rows(0)("ExportFilename"), "")) > 0 Then
                            strFilename = NZStr(dt0.Rows(0)("ExportFilename"), "")
                            strFilename = Replace(strFilename, "{{ddmmyyyy}}", Format(Now(), "ddMMyyyy"), , , CompareMethod.Text)
                            strFilename = Replace(strFilename, "{{yyyymmdd}}", Format(Now(), "yyyyMMdd"), , , CompareMethod.Text)
                            strFilename = Replace(strFilename, "{{hhmmss}}", Format(Now(), "HHmmss"), , , CompareMethod.Text)
                            strFilename = Replace(strFilename, "{{hhmm}}", Format(Now(), "HHmm"), , , CompareMethod.Text)
                            strFilename = Replace(strFilename, "{{@@LoginID}}", GetCurrentLoginID(), , , CompareMethod.Text)
                            strFilename = Replace(strFilename, "{{@@Username}}", GetCurrentUserName(), , , CompareMethod.Text)
                            If Not (strFilename.EndsWith(".txt", StringComparison.InvariantCultureIgnoreCase) OrElse strFilename.EndsWith(".csv", StringComparison.InvariantCultureIgnoreCase) OrElse strFilename.EndsWith(".xlsx", StringComparison.InvariantCultureIgnoreCase)) Then
                                strFilename &= ".xlsx"
                            End If
                        End If

                        Dim i As Integer
                        Dim dt As DataTable
                        Dim strName As String
                        ' Data table i takes its name from column SNi of the control row when that
                        ' column exists, else from query-string SNi, else "Sheet" & i. For
                        ' example, a control table plus two tables, with only an SN1 column
                        ' holding "Orders", gives "Orders" and "Sheet2".
                        For i = 1 To ds.Tables.Count - 1
                            dt = ds.Tables(i)
                            If dt0.Columns.Contains("SN" & i) Then
                                strName = NZStr(dt0.Rows(0)("SN" & i), "")
                            Else
                                strName = context.Request.QueryString("SN" & i)
                            End If
                            If Len(strName) = 0 Then
                                strName = "Sheet" & i
                            End If
                            ' Excel limits sheet names to 31 characters. Names up to 31 are kept,
                            ' and longer ones are cut to their first 30 characters.
                            If Len(strName) > 31 Then
                                strName = Left(strName, 30)
                            End If
                            dt.TableName = strName
                            dt.AcceptChanges()
                        Next

                        ' The control table is dropped after naming so it is not exported;
                        ' afterwards Tables(0) is the first data table.
                        ds.Tables.RemoveAt(0)
                    Else
                        'Set Sheet Names
                        Dim sn As Integer = 0
                        Dim dt As DataTable
                        Dim strName As String
                        ' Without a control table, every table is named in order from query-string
                        ' SN1, SN2 and so on, falling back to Sheet1, Sheet2 and so on.
                        For Each dt In ds.Tables
                            sn = sn + 1
                            strName = context.Request.QueryString("SN" & sn)
                            If Len(strName) = 0 Then
                                strName = "Sheet" & sn
                            End If
                            If Len(strName) > 31 Then
                                strName = Left(strName, 30)
                            End If
                            dt.TableName = strName
                            dt.AcceptChanges()
                        Next
                    End If

                    ' If the first table's name contains "No_Column_Names", the TXT and CSV
                    ' writers are passed False for the header-row flag. For example,
                    ' SN1=Export_No_Column_Names gives that result.
                    If strFilename.EndsWith(".txt", StringComparison.InvariantCultureIgnoreCase) Then
                        SendTXT(ds, strFilename, Not ds.Tables(0).TableName.Contains("No_Column_Names"))
                    ElseIf strFilename.EndsWith(".csv", StringComparison.InvariantCultureIgnoreCase) Then
                        SendCSV(ds, strFilename, Not ds.Tables(0).TableName.Contains("No_Column_Names"))
                    Else
                        SendXLSX(ds, strFilename)
                    End If
                Else
                    ModuleLog("Error in BCMain.ExportXLSX.ashx.ProcessRequest() : Invalid query format : " & strSQL, modLogging.SeverityLvl.ErrorNotify)
                    SendText("Invalid query format...")
                    Exit Sub
                End If

            Else
                modMain.ModuleLog("Error in BCMain.ExportXLSX.ashx.ProcessRequest() : Invalid query format : " & strSQLBase, modLogging.SeverityLvl.ErrorNotify)
                SendText("Invalid query format....")
                Exit Sub
            End If
        End If

        Exit Sub

ProcessRequestError:
        ' Response.End in SendText throws ThreadAbortException, which lands here. Leaving at once
        ' keeps the response already sent from being logged as an error or overwritten.
        If TypeOf Err.GetException() Is System.Threading.ThreadAbortException Then Exit Sub
        modMain.ModuleLog("Error in BCMain.ExportXLSX.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, modLogging.SeverityLvl.ErrorNotify)
        SendText("Error-Please retry. If this happens again, please inform support.")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Builds a SELECT against a table or view from the payload's SelectCols, FilterCriteria and
    ''' SortOrder. Every column name is checked against the object's INFORMATION_SCHEMA columns
    ''' before it is used. In definition mode it sends the column list as JSON instead, and SQL
    ''' stays empty.
    ''' </summary>
    Private Sub ProcessViewOrTable(ByRef SQLBase As String, ByRef Definition As Boolean, ByRef Data As Object, ByRef SQL As String)
        SQLBase = CheckSanitizeDBObj(SQLBase)

        ' The split needs the sanitised name in bracketed form. "[sales].[Orders]" loses its outer
        ' brackets and splits into "sales" and "Orders", while "[Orders]" gives one part and the
        ' schema defaults to dbo.
        Dim sBase() As String = Split(Mid(SQLBase, 2, Len(SQLBase) - 2), "].[")
        Dim strSchema As String = ""
        Dim strTable As String = ""
        If UBound(sBase) >= 1 Then
            strSchema = sBase(0)
            strTable = sBase(1)
        Else
            strSchema = "dbo"
            strTable = sBase(0)
        End If

        Dim drt As DataTable = Nothing
        ' Column metadata comes back in ordinal order, so the definition lists columns in table
        ' order.
        SQL = "SELECT COLUMN_NAME AS ColumnName, DATA_TYPE AS DataType, CHARACTER_MAXIMUM_LENGTH AS MaxLen FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA=" & SQLQuotes(strSchema, DBType.DBStringN) & " AND TABLE_NAME=" & SQLQuotes(strTable, DBType.DBStringN) & " ORDER BY ORDINAL_POSITION"
        ExecSQLDR(SQL, drt)

        ' SQL is cleared so the metadata query is never returned as the export statement.
        SQL = ""
        If Definition Then

            Data = New System.Dynamic.ExpandoObject
            Data.ColumnList = New JSONRetTbl(drt)
            SendJSON_Dynamic(ResultCodes.Success, "", Data)
        Else

            Dim TableCols As New Hashtable
            Dim TableMaxLen As New Hashtable

            Dim drw As DataRow

            ' The column-to-type map is the whitelist for every later check. A null maximum
            ' length, as on numeric types, is stored as -2.
            For Each drw In drt.Rows
                TableCols.Add(NZStr(drw("ColumnName"), ""), NZStr(drw("DataType"), ""))
                TableMaxLen.Add(NZStr(drw("ColumnName"), ""), NZInt(drw("MaxLen"), -2))
            Next

            ' A missing, zero or negative __TOPXNoOfRows leaves out the TOP clause.
            Dim dtop As Integer = NZInt(GetProperty(Data, "__TOPXNoOfRows", False), 0)
            If dtop < 0 Then
                dtop = 0
            End If

            Dim strColList As String = ""
            ' The payload members are read late-bound. SelectCols, FilterCriteria and SortOrder
            ' must each be present as arrays, or the error reaches ProcessRequest's handler.
            Dim arrSelectCols() As Object = Data.SelectCols
            Dim snc As Integer
            Dim strCol As String
            For snc = 0 To UBound(arrSelectCols)
                strCol = NZStr(arrSelectCols(snc), "")
                ' The Hashtable uses its default case-sensitive key comparison, so "orderid" is
                ' rejected when the column is "OrderID". Any unknown name fails the whole request.
                If TableCols.ContainsKey(strCol) Then
                    strColList = strColList & IIf(Len(strColList) > 0, ", ", "") & CheckSanitizeDBObj(strCol)
                Else
                    Err.Raise(10001, , "Invalid request")
                End If
            Next

            'Prepare the filter
            Dim strWhereCriteria As String = ""
            Dim arrFilterCrit() As Object = Data.FilterCriteria
            Dim snw As Integer
            Dim strFCol As String
            ' Each criterion with a non-empty ColName adds "(column operator value)", joined by
            ' AND. For example, ColName "Qty", Comp "GTE", Val "5" on an int column adds the
            ' sanitised Qty, ">=", the numeric-quoted 5, and a closing bracket.
            For snw = 0 To UBound(arrFilterCrit)
                strFCol = NZStr(arrFilterCrit(snw).ColName, "")
                If Len(strFCol) > 0 Then

                    'Raise Error if column does not exist
                    If TableCols.ContainsKey(strFCol) Then
                        Dim sColDataType As String = LCase(NZStr(TableCols(strFCol), ""))
                        ' Only the eight listed comparison codes are accepted, matched
                        ' case-insensitively. Anything else raises an error.
                        Select Case UCase(NZStr(arrFilterCrit(snw).Comp, ""))
                            Case "EQ"
                                strWhereCriteria = strWhereCriteria & IIf(Len(strWhereCriteria) > 0, " AND (", "(") & CheckSanitizeDBObj(strFCol) & "="
                            Case "LIKE"
                                strWhereCriteria = strWhereCriteria & IIf(Len(strWhereCriteria) > 0, " AND (", "(") & CheckSanitizeDBObj(strFCol) & " LIKE "
                            Case "NOT LIKE"
                                strWhereCriteria = strWhereCriteria & IIf(Len(strWhereCriteria) > 0, " AND (", "(") & CheckSanitizeDBObj(strFCol) & " NOT LIKE "
                            Case "GT"
                                strWhereCriteria = strWhereCriteria & IIf(Len(strWhereCriteria) > 0, " AND (", "(") & CheckSanitizeDBObj(strFCol) & ">"
                            Case "LT"
                                strWhereCriteria = strWhereCriteria & IIf(Len(strWhereCriteria) > 0, " AND (", "(") & CheckSanitizeDBObj(strFCol) & "<"
                            Case "GTE"
                                strWhereCriteria = strWhereCriteria & IIf(Len(strWhereCriteria) > 0, " AND (", "(") & CheckSanitizeDBObj(strFCol) & ">="
                            Case "LTE"
                                strWhereCriteria = strWhereCriteria & IIf(Len(strWhereCriteria) > 0, " AND (", "(") & CheckSanitizeDBObj(strFCol) & "<="
                            Case "NE"
                                strWhereCriteria = strWhereCriteria & IIf(Len(strWhereCriteria) > 0, " AND (", "(") & CheckSanitizeDBObj(strFCol) & "<>"
                            Case Else
                                Err.Raise(10001, , "Invalid request..")
                        End Select
                        ' The value is quoted by the column's own data type, not by anything the
                        ' client sends. Types not listed fall back to nvarchar quoting.
                        Select Case sColDataType
                            Case "nchar", "ntext", "nvarchar"
                                strWhereCriteria = strWhereCriteria & SQLQuotes(NZStr(arrFilterCrit(snw).Val, ""), DBType.DBStringN) & ")"
                            Case "text", "varchar", "char"
                                strWhereCriteria = strWhereCriteria & SQLQuotes(NZStr(arrFilterCrit(snw).Val, ""), DBType.DBString) & ")"
                            Case "money", "int", "decimal", "smallint", "numeric", "tinyint", "float", "bigint"
                                strWhereCriteria = strWhereCriteria & SQLQuotes(NZStr(arrFilterCrit(snw).Val, ""), DBType.DBNumeric) & ")"
                            Case "datetime"
                                strWhereCriteria = strWhereCriteria & SQLQuotes(NZStr(arrFilterCrit(snw).Val, ""), DBType.DBDateTime) & ")"
                            Case "smalldatetime"
                                strWhereCriteria = strWhereCriteria & SQLQuotes(NZStr(arrFilterCrit(snw).Val, ""), DBType.DBShortDateTime) & ")"
                            Case "date"
                                strWhereCriteria = strWhereCriteria & SQLQuotes(NZStr(arrFilterCrit(snw).Val, ""), DBType.DBDate) & ")"
                            Case "uniqueidentifier"
                                strWhereCriteria = strWhereCriteria & SQLQuotes(NZStr(arrFilterCrit(snw).Val, ""), DBType.DBGuid) & ")"
                            Case "bit"
                                strWhereCriteria = strWhereCriteria & SQLQuotes(NZStr(arrFilterCrit(snw).Val, ""), DBType.DBBit) & ")"
                            Case Else
                                strWhereCriteria = strWhereCriteria & SQLQuotes(NZStr(arrFilterCrit(snw).Val, ""), DBType.DBStringN) & ")"
                        End Select
                    Else
                        Err.Raise(10001, , "Invalid request.")
                    End If
                End If
            Next

            'prepare the sort
            Dim strOrderCriteria As String = ""
            Dim arrSortOrder() As Object = Data.SortOrder
            Dim snx As Integer
            Dim strSCol As String
            ' Sort entries accept only ASC or DESC, matched case-insensitively, and are joined by
            ' commas in payload order. Entries with an empty ColName are skipped.
            For snx = 0 To UBound(arrSortOrder)
                strSCol = NZStr(arrSortOrder(snx).ColName, "")
                If Len(strSCol) > 0 Then
                    'Raise Error if column does not exist
                    If TableCols.ContainsKey(strSCol) Then
                        Select Case UCase(NZStr(arrSortOrder(snx).Dirn, ""))
                            Case "ASC"
                                strOrderCriteria = strOrderCriteria & IIf(Len(strOrderCriteria) > 0, ", ", "") & CheckSanitizeDBObj(strSCol) & " ASC"
                            Case "DESC"
                                strOrderCriteria = strOrderCriteria & IIf(Len(strOrderCriteria) > 0, ", ", "") & CheckSanitizeDBObj(strSCol) & " DESC"
                            Case Else
                                Err.Raise(10001, , "Invalid request...")
                        End Select

                    Else
                        Err.Raise(10001, , "Invalid request.")
                    End If
                End If
            Next

            'prepare the SQL Output
            If Len(strColList) > 0 Then
                SQL = "SELECT " & IIf(dtop > 0, "TOP " & dtop & " ", "") & strColList & " FROM " & SQLBase
                If Len(strWhereCriteria) > 0 Then
                    SQL = SQL & " WHERE " & strWhereCriteria
                End If
                If Len(strOrderCriteria) > 0 Then
                    SQL = SQL & " ORDER BY " & strOrderCriteria
                End If
            End If

        End If

    End Sub

    Private Sub ProcessSP(ByRef SQLBase As String, ByRef Definition As Boolean, ByRef Data As Object, ByRef SQL As String)
        SQLBase = NZStr(ExecSQLScalar("SELECT [dbo].[fnMain_GetSPExecSQL](" & SQLQuotes(SQLBase, DBType.DBStringN) & ", N'@ReqByLoginID') AS NewSQLBase"), "")
        ProcessTokenSQL(SQLBase, Definition, Data, SQL)
    End Sub

    ''' <summary>
    ''' Definition mode sends the parameter list found in the tokens as JSON. Otherwise the tokens
    ''' are filled from the payload to produce the export SQL.
    ''' </summary>
    Private Sub ProcessTokenSQL(ByRef SQLBase As String, ByRef Definition As Boolean, ByRef Data As Object, ByRef SQL As String)
        If Definition Then
            Dim dt As New DataTable
            modWebPart.ProcessStrTokensGetDefinition(SQLBase, dt)
            Data = New System.Dynamic.ExpandoObject
            Data.ParamList = New JSONRetTbl(dt)
            SendJSON_Dynamic(ResultCodes.Success, "", Data)
        Else
            SQL = modWebPart.ProcessStrTokens(SQLBase, Data)
        End If
    End Sub

    ''' <summary>
    ''' False makes ASP.NET create a fresh handler for each request.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Clears any buffered output, writes the message and ends the response. Response.End throws
    ''' ThreadAbortException, so nothing after a SendText call in ProcessRequest runs.
    ''' </summary>
    Private Sub SendText(ByVal TextMsg As String)
        With System.Web.HttpContext.Current.Response
            .ClearContent()
            .Write(TextMsg)
            .End()
        End With
    End Sub

End Class
