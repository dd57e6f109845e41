Imports System.Web
Imports System.Web.SessionState
Imports System.Dynamic

''' <summary>
''' Handles an AJAX endpoint that reads the "Action" query-string value, runs one operation, and
''' writes a JSON reply through SendJSON or SendJSON_Dynamic. Implementing IReadOnlySessionState
''' lets it read session state but not change it.
''' </summary>
Public Class JSON
    Implements System.Web.IHttpHandler, IReadOnlySessionState
    
    ''' <summary>
    ''' On Error sends any runtime error to ErrorHandler, which logs the error and replies with a
    ''' generic message. The Exit Sub before the label stops the normal path from running into the
    ''' handler.
    ''' </summary>
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        On Error GoTo ErrorHandler
        ' PreprocessWebPart fills qsDS by reference with the request data that every branch reads.
        ' When it returns False, this handler returns without writing a reply of its own.
        Dim qsDS As Object = Nothing : If Not PreprocessWebPart(context, qsDS, True, False, False) Then Exit Sub 'get objects from QS

        ' ErrMsg is passed by reference to the helpers, which may fill it. It is then forwarded as
        ' the message of the reply, even on success.
        Dim AUserID = 0 : Dim ErrMsg As String = String.Empty
        Dim allQS As String
        ' A missing or unknown Action falls through to Case Else, which sends the generic retry
        ' message.
        Select Case context.Request.QueryString("Action")
            Case "GetTabs"
                Dim DT As DataTable
                Dim TabCount As Integer

                Dim TabSubtitle As String = ""
                Dim TabTitle As String = ""
                ' The tab type either comes directly from TabType or is resolved below from
                ' DynamicTabType. TabParam is used in both cases.
                Dim TabType As String = GetProperty(qsDS, "TabType", True)
                Dim TabParam As String = GetProperty(qsDS, "TabParam", True)
                allQS = GetProperty(qsDS, "AllQS", True)
                Dim ModulePrefix As String = GetProperty(qsDS, "ModulePrefix", True)
                ' Nothing can be looked up without ModulePrefix, so the request is rejected before
                ' any other check.
                If Len(ModulePrefix) <= 0 Then SendJSON(ResultCodes.ErrMissingData, "Invalid Tab Request (Missing ModulePrefix)", "", False, True) : Exit Sub
                If Len(TabType) <= 0 Then
                    Dim DynamicTabType As String = GetProperty(qsDS, "DynamicTabType", True)
                    If Len(DynamicTabType) <= 0 Then SendJSON(ResultCodes.ErrInvalidData, "Invalid Tab Request (Missing TabType/DynamicTabType)", "", False, True) : Exit Sub

                    'Dynamic tab
                    Dim DynamicTabDefn As String = GetDynamicTabType(ModulePrefix, DynamicTabType, GetProperty(qsDS, "DynamicTabParam", True), TabParam)

                    ' An empty dynamic definition is reported as a permission failure, not as a
                    ' missing tab.
                    If Len(DynamicTabDefn) = 0 Then SendJSON(ResultCodes.ErrAccessDenied, "No tab access permission (DT)", "", False, True) : Exit Sub
                    ' The definition is split on the bullet character into type, title and
                    ' subtitle. For example, "X•Orders•Open" gives TabType "X", TabTitle "Orders"
                    ' and TabSubtitle "Open". Parts that are absent keep their "" defaults.
                    Dim DynTabs() = Split(DynamicTabDefn, "•") : If UBound(DynTabs) >= 0 Then TabType = DynTabs(0)
                    If UBound(DynTabs) >= 1 Then TabTitle = DynTabs(1)
                    If UBound(DynTabs) >= 2 Then TabSubtitle = DynTabs(2)
                    If Len(TabType) <= 0 Then SendJSON(ResultCodes.ErrNotFound, "Invalid Tab Request (Missing TabType/DynamicTabType)", "", False, True) : Exit Sub
                End If
                ' A static tab always reaches this lookup. A dynamic tab skips it once its
                ' definition has supplied a title or a subtitle.
                If Len(TabTitle) = 0 And Len(TabSubtitle) = 0 Then
                    'non-dynamic tab
                    Dim ret As String = modTabs.GetTabData(ModulePrefix, TabType, TabParam, allQS)
                    ' GetTabData returns the title and subtitle joined by the bullet character, in
                    ' that order.
                    Dim retSpl() = Split(ret, "•")
                    If UBound(retSpl) >= 0 Then TabTitle = retSpl(0)
                    If UBound(retSpl) >= 1 Then TabSubtitle = retSpl(1)
                End If
                DT = Nothing
                ' DT starts as Nothing and is filled by reference. The returned count decides
                ' success, and ErrMsg may carry extra detail.
                TabCount = modTabs.GetTabs(DT, ModulePrefix, TabType, TabParam, False, ErrMsg)

                ' qsDS is replaced with a new ExpandoObject. From here on it is the reply payload,
                ' not the request data.
                If TabCount > 0 Then ' ensure addtl errormsg
                    qsDS = New ExpandoObject()
                    qsDS.Tbl = New JSONRetTbl(DT, False, False)
                    qsDS.title = TabTitle
                    qsDS.subtitle = TabSubtitle

                    SendJSON_Dynamic(ResultCodes.Success, ErrMsg, qsDS, False, True)
                Else
                    ' Zero tabs with no explanation from GetTabs gets a default permission
                    ' message.
                    If Len(ErrMsg) = 0 Then ErrMsg = "No tab access permission (T)"
                    SendJSON(ResultCodes.ErrOther, ErrMsg, "", False, True)
                End If

            Case "GetTableConfig"
                Dim DT As DataTable = Nothing
                Dim TabCount As Integer
                Dim DbColNames = ""

                ' ModulePrefix and RecType are read late-bound from the request object. If either
                ' member is missing, the runtime error is handled by ErrorHandler.
                TabCount = modMainTblCol.GetModuleTableColsAndNames(DT, qsDS.ModulePrefix, qsDS.RecType, DbColNames, False, ErrMsg)

                If TabCount > 0 Then ' ensure addtl errormsg
                    qsDS = New ExpandoObject()
                    qsDS.Tbl = New JSONRetTbl(DT, False, False)
                    SendJSON_Dynamic(ResultCodes.Success, ErrMsg, qsDS, False, True)
                Else
                    SendJSON(ResultCodes.ErrNotFound, ErrMsg, "", False, True)
                End If

            Case "GetSlickGridConfig"
                Dim Ds As DataSet = Nothing
                Dim DbColNames = ""
                ' modKey is used for three things: the column query, the column ids, and the
                ' settings query below.
                Dim modKey As String = qsDS.ModKey

                ' Ds is expected to hold a "SlickGridCols" table of column definitions. Any other
                ' tables it contains are passed through as OthDS.
                Dim TabCount As Integer = modMainTblCols.GetModuleSlickGridColsAndNames(modKey, Ds, DbColNames, ErrMsg)
                Dim rowKeyField As String = ""

                If TabCount > 0 Then ' ensure addtl errormsg
                    qsDS = New ExpandoObject()

                    Dim colDefs As New List(Of Dictionary(Of String, Object))
                    Dim DR As DataRow
                    For Each DR In Ds.Tables("SlickGridCols").Rows
                        ' The row key is taken from the first row before the width check. A first
                        ' column that is hidden because its width is zero still supplies the key.
                        If Len(rowKeyField) = 0 Then rowKeyField = ParseDBColName(DR("DBColName"))
                        Dim UIColWidth As Double = NZDbl(DR("UIColWidth"), 0.0)
                        ' A null or non-positive width hides the column from the client.
                        If UIColWidth <= 0.0 Then Continue For

                        Dim colDefDic = New Dictionary(Of String, Object)
                        ' The id joins modKey and ColKey. For example, modKey "INV" and ColKey 7
                        ' give "INV|7".
                        colDefDic.Add("id", modKey & "|" & NZInt(DR("ColKey"), 0))
                        colDefDic.Add("name", CStr(DR("UIColName")))
                        ' The field is the bare column name. Aliases, table prefixes and brackets
                        ' are removed by ParseDBColName.
                        colDefDic.Add("field", ParseDBColName(DR("DBColName")))

                        Dim UIFormatter As String = NZStr(DR("UIFormatter"), "")
                        If Len(UIFormatter) > 0 Then colDefDic.Add("formatter", UIFormatter)

                        colDefDic.Add("width", UIColWidth)

                        Dim UIColMinWidth As Integer = NZInt(DR("UIColMinWidth"), 0)
                        If UIColMinWidth > 0 Then colDefDic.Add("minWidth", UIColMinWidth)

                        Dim UIColMaxWidth As Integer = NZInt(DR("UIColMaxWidth"), 0)
                        If UIColMaxWidth > 0 Then colDefDic.Add("maxWidth", UIColMaxWidth)

                        Dim UIEditor As String = NZStr(DR("UIEditor"), "")
                        ' An editor is attached only when the column is not read-only and an
                        ' editor name is configured.
                        If NZInt(DR("ReadOnly"), 0) = 0 AndAlso Len(UIEditor) > 0 Then colDefDic.Add("editor", UIEditor)

                        Dim UIOthParams As String = NZStr(DR("UIOthParams"), "")
                        If Len(UIOthParams) > 0 Then
                            ' Extra column options are bullet-separated "key: value" pairs. For
                            ' example, "sortable: true•cssClass: x" adds sortable and cssClass as
                            ' string values. A key that repeats one already added, such as
                            ' "width", makes Dictionary.Add throw, and ErrorHandler then replaces
                            ' the whole reply.
                            Dim UIOthParamAry() As String = Split(UIOthParams, "•")
                            For i = 0 To UBound(UIOthParamAry)
                                Dim iColon As Integer = InStr(UIOthParamAry(i), ":")
                                ' InStr returns 0 when there is no colon and 1 for a leading
                                ' colon. Both cases are skipped.
                                If iColon <= 1 Then Continue For 'colon found and is not the first char, must be Key: xxx
                                Dim key1 As String = Trim(Left(UIOthParamAry(i), iColon - 1))
                                ' Only the first colon splits the pair. For example, "a:b:c" gives
                                ' the key "a" and the value "b:c".
                                Dim val1 As String = Trim(Mid(UIOthParamAry(i), iColon + 1))
                                If Len(key1) = 0 OrElse Len(val1) = 0 Then Continue For 'ignore this entry
                                colDefDic.Add(key1, val1)
                            Next
                        End If
                        colDefs.Add(colDefDic)
                    Next

                    qsDS.RowKeyField = rowKeyField
                    qsDS.columns = colDefs

                    'add other DTs
                    Dim othDict = New Dictionary(Of String, Object)
                    Dim DT As DataTable
                    ' Every table except SlickGridCols is exposed under its own name. The column
                    ' table is left out because it is already sent as columns.
                    For Each DT In Ds.Tables
                        If DT.TableName = "SlickGridCols" Then Continue For
                        othDict.Add(DT.TableName, New JSONRetTbl(DT, False, False))
                    Next
                    ' OthDS is added only when other tables exist, so the client must allow for it
                    ' being absent.
                    If othDict.Count > 0 Then qsDS.OthDS = othDict

                    'add other settings (other than the columns stuff)
                    Dim othDT As DataTable = Nothing
                    ' The settings dictionary holds strings, so the integer settings are converted
                    ' to text when they are added.
                    Dim othDict2 = New Dictionary(Of String, String)
                    ' This query includes AutoEdit and ReqTimeoutMS. If it yields a count of zero
                    ' or less, the fallback query below runs without those two columns, and their
                    ' keys are then never sent.
                    If ExecSQLDR("SELECT RowHeight, HeaderRowHeight, AddSelColumn, AutoEdit, ForceFitColumns, ReqTimeoutMS, GetDataURL, AddRowURL, DelRowURL, UpdRowURL, UpdRowFldURL, CustomURL, ExportURL FROM tblMainSlickGridConfig WHERE Module=" & SQLQuotes(modKey, DBType.DBStringN), othDT, 240, False, "") > 0 Then
                        'populate settings
                        Dim cfgDR As DataRow = othDT.Rows(0)
                        ' A height is sent only when it is positive, so a null or zero height
                        ' leaves the client default in place.
                        If NZInt(cfgDR("RowHeight"), 0) > 0 Then othDict2.Add("RowHeight", CInt(cfgDR("RowHeight")))
                        If NZInt(cfgDR("HeaderRowHeight"), 0) > 0 Then othDict2.Add("HeaderRowHeight", CInt(cfgDR("HeaderRowHeight")))
                        ' Math.Abs makes a stored -1 into 1 while 0 stays 0. A null value omits
                        ' the key entirely.
                        If Not IsDBNull(cfgDR("AddSelColumn")) Then othDict2.Add("AddSelColumn", Math.Abs(NZInt(cfgDR("AddSelColumn"), 0)))
                        If Not IsDBNull(cfgDR("AutoEdit")) Then othDict2.Add("AutoEdit", Math.Abs(NZInt(cfgDR("AutoEdit"), 0)))
                        If Not IsDBNull(cfgDR("ForceFitColumns")) Then othDict2.Add("ForceFitColumns", Math.Abs(NZInt(cfgDR("ForceFitColumns"), 0)))
                        If Not IsDBNull(cfgDR("ReqTimeoutMS")) Then othDict2.Add("ReqTimeoutMS", Math.Abs(NZInt(cfgDR("ReqTimeoutMS"), 0)))
                        ' A URL setting is included only when it is non-empty.
                        If Len(NZStr(cfgDR("GetDataURL"), "")) > 0 Then othDict2.Add("GetDataURL", cfgDR("GetDataURL"))
                        If Len(NZStr(cfgDR("AddRowURL"), "")) > 0 Then othDict2.Add("AddRowURL", cfgDR("AddRowURL"))
                        If Len(NZStr(cfgDR("DelRowURL"), "")) > 0 Then othDict2.Add("DelRowURL", cfgDR("DelRowURL"))
                        If Len(NZStr(cfgDR("UpdRowURL"), "")) > 0 Then othDict2.Add("UpdRowURL", cfgDR("UpdRowURL"))
                        If Len(NZStr(cfgDR("UpdRowFldURL"), "")) > 0 Then othDict2.Add("UpdRowFldURL", cfgDR("UpdRowFldURL"))
                        If Len(NZStr(cfgDR("CustomURL"), "")) > 0 Then othDict2.Add("CustomURL", cfgDR("CustomURL"))
                        If Len(NZStr(cfgDR("ExportURL"), "")) > 0 Then othDict2.Add("ExportURL", cfgDR("ExportURL"))

                    Else
                        If ExecSQLDR("SELECT RowHeight, HeaderRowHeight, AddSelColumn, ForceFitColumns, GetDataURL, AddRowURL, DelRowURL, UpdRowURL, UpdRowFldURL, CustomURL, ExportURL FROM tblMainSlickGridConfig WHERE Module=" & SQLQuotes(modKey, DBType.DBStringN), othDT, 240, False, "") > 0 Then
                            Dim cfgDR2 As DataRow = othDT.Rows(0)
                            If NZInt(cfgDR2("RowHeight"), 0) > 0 Then othDict2.Add("RowHeight", CInt(cfgDR2("RowHeight")))
                            If NZInt(cfgDR2("HeaderRowHeight"), 0) > 0 Then othDict2.Add("HeaderRowHeight", CInt(cfgDR2("HeaderRowHeight")))
                            If Not IsDBNull(cfgDR2("AddSelColumn")) Then othDict2.Add("AddSelColumn", Math.Abs(NZInt(cfgDR2("AddSelColumn"), 0)))
                            If Not IsDBNull(cfgDR2("ForceFitColumns")) Then othDict2.Add("ForceFitColumns", Math.Abs(NZInt(cfgDR2("ForceFitColumns"), 0)))
                            If Len(NZStr(cfgDR2("GetDataURL"), "")) > 0 Then othDict2.Add("GetDataURL", cfgDR2("GetDataURL"))
                            If Len(NZStr(cfgDR2("AddRowURL"), "")) > 0 Then othDict2.Add("AddRowURL", cfgDR2("AddRowURL"))
                            If Len(NZStr(cfgDR2("DelRowURL"), "")) > 0 Then othDict2.Add("DelRowURL", cfgDR2("DelRowURL"))
                            If Len(NZStr(cfgDR2("UpdRowURL"), "")) > 0 Then othDict2.Add("UpdRowURL", cfgDR2("UpdRowURL"))
                            If Len(NZStr(cfgDR2("UpdRowFldURL"), "")) > 0 Then othDict2.Add("UpdRowFldURL", cfgDR2("UpdRowFldURL"))
                            If Len(NZStr(cfgDR2("CustomURL"), "")) > 0 Then othDict2.Add("CustomURL", cfgDR2("CustomURL"))
                            If Len(NZStr(cfgDR2("ExportURL"), "")) > 0 Then othDict2.Add("ExportURL", cfgDR2("ExportURL"))
                        End If
                    End If
                    ' OthSettings is attached only when at least one setting was found.
                    If othDict2.Count > 0 Then qsDS.OthSettings = othDict2

                    'finally, send JSON
                    SendJSON_Dynamic(ResultCodes.Success, ErrMsg, qsDS, False, True)
                Else
                    ' A module with no grid columns gets ErrNoRecords and no configuration.
                    SendJSON(ResultCodes.ErrNoRecords, ErrMsg, "", False, True)
                End If

            Case "GetSearchWidgets"
                ' GetWidgets and GetLookup write their own replies, so nothing more is sent here.
                GetWidgets(qsDS)

            Case "GetLookup"
                GetLookup(qsDS)

            Case "ClearAllCache"
                ' Every cache file dependency is invalidated, whatever the module.
                modCacheHelper.InvalidateAllCacheFileDependencies()
                SendJSON(ResultCodes.Success, "Cache Cleared", "", False, True)

            Case "WakeEventService"
                If modMain.WakeEventSvc() Then
                    SendJSON(ResultCodes.Success, "", "", False, True)
                Else
                    SendJSON(ResultCodes.ErrMissingData, "Could not wake event service", "", False, True)
                End If

            Case "GetPrinterList"
                ' The installed printer names are joined by the bullet character and returned as
                ' the message text.
                SendJSON(ResultCodes.Success, clsPrintLbl.GetInstalledPrintersStr("•"), "", False, True)

            Case "PrintLabel"
                ' PrintLabel does not set ErrMsg, so both outcomes are sent with an empty message.
                ' Only the result code tells them apart.
                If PrintLabel(qsDS, ErrMsg) Then
                    SendJSON(ResultCodes.Success, ErrMsg, "", False, True)
                Else
                    SendJSON(ResultCodes.ErrMissingData, ErrMsg, "", False, True)
                End If

            Case Else
                ' This is the same generic text that ErrorHandler sends, so the client cannot tell
                ' an unknown action from a failure.
                SendJSON(ResultCodes.ErrMissingData, "AJAX Error-Please retry. If this happens again, please inform support.", "", False, True)
        End Select
        Exit Sub
ErrorHandler:
        ' The error number, description and full error text are logged before the generic reply is
        ' sent.
        ModuleLog("Error in BCMain.JSON.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotify, False, False)
        SendJSON(ResultCodes.ErrMissingData, "AJAX Error-Please retry. If this happens again, please inform support.", "", False, True)
    End Sub

    ''' <summary>
    ''' Builds one label from the request properties and prints it Qty times. Any error is logged
    ''' and turned into False instead of being raised. ResultMsg is not assigned here.
    ''' </summary>
    Private Function PrintLabel(Data As Object, ByRef ResultMsg As String) As Boolean
        On Error GoTo ErrorHandler
        ModuleLog("JSON.ashx PrintLabel BEGIN", SeverityLvl.ErrorNotify, False, False)

        Dim clsPrintLbl As New clsPrintLbl
        clsPrintLbl.PrintToPrinterName = modJSON.GetProperty(Data, "PrinterName", False)
        clsPrintLbl.LabelLine1 = modJSON.GetProperty(Data, "Line1", False)
        clsPrintLbl.LabelLine2 = modJSON.GetProperty(Data, "Line2", False)
        clsPrintLbl.LabelLine3 = modJSON.GetProperty(Data, "Line3", False)
        clsPrintLbl.LabelLine4 = modJSON.GetProperty(Data, "Line4", False)
        clsPrintLbl.Barcode39 = modJSON.GetProperty(Data, "Barcode", False)
        ' Rotation applies only when the value is exactly "1".
        clsPrintLbl.Rotate90Deg = (modJSON.GetProperty(Data, "Rotate90Deg", False) = "1")
        ' The quantity is clamped to the range 1 to 10. For example, 0 or a negative value prints
        ' once, and 25 prints ten times.
        Dim iQty As Integer = NZInt(modJSON.GetProperty(Data, "Qty", False), 0)
        If iQty <= 0 Then iQty = 1
        If iQty > 10 Then iQty = 10 'hard cap at 10
        For i = 1 To iQty
            clsPrintLbl.PrintLabel()
        Next

        ModuleLog("JSON.ashx PrintLabel END", SeverityLvl.ErrorNotify, False, False)
        ' Returning here keeps the success path from falling into ErrorHandler.
        Return True
ErrorHandler:
        ModuleLog("JSON.ashx PrintLabel Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify, False, False)
        Return False
    End Function

    ''' <summary>
    ''' Collects the filter values that are present and passes them to spMain_GetWidgets, with the
    ''' current login ID as the first argument.
    ''' </summary>
    Private Sub GetWidgets(Data As Object)
        'Initialize with empty strings, so no error out if missing keys
        Dim Module1 As String = ""
        Dim Category As String = ""
        Dim IDs As String = ""
        If modJSON.HasProperty(Data, "Module") Then Module1 = NZStr(Data.[Module], "")
        If modJSON.HasProperty(Data, "Category") Then Category = NZStr(Data.Category, "")

        ' IDs are joined with commas in this order: ID, Header, Content, Footer, SGID. For
        ' example, ID "3" and Footer "9" give "3,9". A present but empty value still adds a comma
        ' after earlier text, so "3", "" and "4" give "3,,4".
        If modJSON.HasProperty(Data, "ID") Then IDs = IDs & IIf(Len(IDs) > 0, ",", "") & NZStr(Data.ID, "")
        If modJSON.HasProperty(Data, "Header") Then IDs = IDs & IIf(Len(IDs) > 0, ",", "") & NZStr(Data.Header, "")
        If modJSON.HasProperty(Data, "Content") Then IDs = IDs & IIf(Len(IDs) > 0, ",", "") & NZStr(Data.Content, "")
        If modJSON.HasProperty(Data, "Footer") Then IDs = IDs & IIf(Len(IDs) > 0, ",", "") & NZStr(Data.Footer, "")
        If modJSON.HasProperty(Data, "SGID") Then IDs = IDs & IIf(Len(IDs) > 0, ",", "") & NZStr(Data.SGID, "")

        ' Each text argument passes through SQLQuotes, while the login ID is concatenated as
        ' returned.
        Dim strSQL As String = "EXEC [dbo].[spMain_GetWidgets] " & IGWebAppSecure.Main.GetCurrentLoginID() & ", " & SQLQuotes(Module1, DBType.DBStringN) & ", " &
            SQLQuotes(Category, DBType.DBStringN) & ", " & SQLQuotes(IDs, DBType.DBStringN) & ";"

        Dim DT As DataTable = Nothing
        ' The row count is ignored, and DT is wrapped and sent as Success whatever the query
        ' returned.
        Call ExecSQLDR(strSQL, DT, 240, False, "")

        Dim qsDS As Object = New ExpandoObject()
        qsDS.Tbl = New JSONRetTbl(DT, False, False)
        SendJSON_Dynamic(ResultCodes.Success, "", qsDS, False, True)
    End Sub

    ''' <summary>
    ''' Returns up to 1000 rows from the table named by the TblName web-part parameter. LookupCat
    ''' and LookupKey optionally filter the rows, and Order optionally sorts them.
    ''' </summary>
    Private Sub GetLookup(Data As Object)
        Dim ErrMsg As String = String.Empty

        Dim DT As DataTable = Nothing
        'Get table
        Dim strSQL As String = "SELECT TOP 1000 * FROM " & modData.SanitizeField(WebPartParam(HttpContext.Current, "TblName"), 30, True)

        'Do WHERE clause
        If modJSON.HasProperty(Data, "LookupCat") And modJSON.HasProperty(Data, "LookupKey") Then
            ' In SQL, each filter switches itself off when its value is empty, through LEN(...) =
            ' 0. Otherwise it becomes an IN list. For example, LookupCat "A, B" gives LookupCat IN
            ' ('A', 'B') in quoted form.
            strSQL = strSQL & " WHERE (LEN(" & SQLQuotes(NZStr(Data.LookupCat, ""), DBType.DBStringN) & ") = 0 OR LookupCat IN (" & BuildLikeClause(NZStr(Data.LookupCat, "")) & ")) AND (LEN(" & SQLQuotes(NZStr(Data.LookupKey, ""), DBType.DBStringN) & ") = 0 OR LookupKey IN (" & BuildLikeClause(NZStr(Data.LookupKey, "")) & "))"
        ElseIf modJSON.HasProperty(Data, "LookupCat") Then
            strSQL = strSQL & " WHERE (LEN(" & SQLQuotes(NZStr(Data.LookupCat, ""), DBType.DBStringN) & ") = 0 OR LookupCat IN (" & BuildLikeClause(NZStr(Data.LookupCat, "")) & "))"
        ElseIf modJSON.HasProperty(Data, "LookupKey") Then
            strSQL = strSQL & " WHERE (LEN(" & SQLQuotes(NZStr(Data.LookupKey, ""), DBType.DBStringN) & ") = 0 OR LookupKey IN (" & BuildLikeClause(NZStr(Data.LookupKey, "")) & "))"
        End If

        'Do order clause
        If modJSON.HasProperty(Data, "Order") Then
            ' The ORDER BY column goes through the same SanitizeField call as the table name.
            strSQL = strSQL & " ORDER BY " & modData.SanitizeField(NZStr(Data.Order, ""), 30, True)
        End If


        Call ExecSQLDR(strSQL, DT, 240, False, "")

        Dim qsDS As Object = New ExpandoObject()

        qsDS.Tbl = New JSONRetTbl(DT, False, False)

        SendJSON_Dynamic(ResultCodes.Success, "", qsDS, False, True)

    End Sub

    ''' <summary>
    ''' Turns a comma-separated string into a list of quoted items for an SQL IN clause. Items are
    ''' trimmed only when there is a comma. For example, " x , y" gives two quoted items, x and y,
    ''' while " x" alone keeps its space.
    ''' </summary>
    Private Function BuildLikeClause(input As String) As String
        Dim FinalString As String = String.Empty
        If input.Contains(",") Then
            Dim TempSplit() = Split(input, ",")
            For i = 0 To TempSplit.Length - 1
                FinalString = FinalString & SQLQuotes(Trim(TempSplit(i)), DBType.DBStringN)
                If i < TempSplit.Length - 1 Then
                    FinalString = FinalString & ", "
                End If
            Next
        Else
            FinalString = SQLQuotes(input, DBType.DBStringN)
        End If

        Return FinalString
    End Function

    ''' <summary>
    ''' Formats a date as day without a leading zero, abbreviated month, four-digit year and 24-hour
    ''' time, after StrPrepend. A DBNull value returns ValIfNoDate instead.
    ''' </summary>
    Private Function GetDateDesc(Dt As Object, StrPrepend As String, Optional ValIfNoDate As String = "") As String
        If Not IsDBNull(Dt) Then
            Return StrPrepend & Format(Dt, "d MMM yyyy HH:mm:ss")
        End If
        Return ValIfNoDate
    End Function
    
    ''' <summary>
    ''' Returning False makes ASP.NET create a new handler instance for each request.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Reduces a column expression to a bare field name. The text after the last " AS " is kept
    ''' (matched case-insensitively), then the text after the last dot, then brackets are removed.
    ''' For example, "t.[Qty] AS [Quantity]" gives "Quantity", and "dbo.tbl.[Qty]" gives "Qty".
    ''' </summary>
    Private Function ParseDBColName(DBColName As String) As String
        Dim i As Integer = InStrRev(DBColName, " AS ", -1, CompareMethod.Text)
        If i > 0 Then DBColName = Mid(DBColName, i + 4)
        i = InStrRev(DBColName, ".", -1, CompareMethod.Binary)
        If i > 0 Then DBColName = Mid(DBColName, i + 1)
        Return Replace(Replace(DBColName, "[", ""), "]", "")
    End Function

End Class
