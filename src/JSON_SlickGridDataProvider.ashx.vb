Imports System.Web
Imports System.Web.Services
Imports System.Web.SessionState
Imports PetersDatePackage

''' <summary>
''' Serves a grid's data and edits as JSON. PreprocessWebPart reads the request into ModData. The
''' module's permitted column names are then fetched, and the PartSQL template is turned into SQL
''' with them. The Action query value picks the branch. GetData sends the query's table. Edit
''' actions go through ExecAndReturnResults, which reads a fixed result-set layout and, for the
''' _SGCfg actions, clears "SG" cache entries. Single-field updates must first pass
''' CheckCanUpdRowFld. DbColNames and RetMsg are instance fields shared by these steps, and
''' IsReusable is False, so they are not shared between requests.
''' </summary>
Public Class JSON_SlickGridDataProvider
    Implements System.Web.IHttpHandler, IReadOnlySessionState
    'USAGE:
    'We use a session to store WebPartGUID so that ProcessWebParts version is applied
    'Session is not necessary if it's not accessed via ProcessWebParts!

    'INPUTS:
    'ModKey->via GETParams or file name (via ProcessWebPart)
    'Action: GetData, AddRow, DelRow, UpdRow, UpdRowFld, AddRow_SGCfg, DelRow_SGCfg, UpdRowFld_SGCfg, Custom
    'PartSQL
    'AddRow: POST JSON {array of stuff if necessary}
    'DelRow: POST JSON {array of TblKeys to delete} (from PartSQL #TblKey field)
    'UpdRow: POST JSON {TblKey:123, array of UpdRowFlds}
    'UpdRowFld: POST JSON {TblKey:123, ColID:ColID from get_col_properties array, ColKey:ColKey, FldName:DBColName, ...}
    'AddRow_SGCfg: POST JSON {SGModule:ModuleShortName, array of whatever}
    'DelRow_SGCfg: POST JSON {RowIDs:space-separated RowIDs to delete}
    'UpdRowFld_SGCfg: POST JSON {RowID:ID, ColID:ColID from get_col_properties array, ColKey:ColKey, FldName:DBColName, ...}
    'Custom: POST JSON {ActionCustom:..., array of whatever}
    Private DbColNames As String = ""
    ''' <summary>
    ''' Passed to GetModuleSlickGridColNames, then overwritten by ExecAndReturnResults with the
    ''' first result row's RetMsg.
    ''' </summary>
    Private RetMsg As String = ""

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' Any runtime error goes to ErrorHandler, which logs it and sends a generic AjaxError.
        ' This includes late-bound access to a member that ModData lacks.
        On Error GoTo ErrorHandler
        Dim ModData As Object = Nothing
        ' When preprocessing fails, this handler returns without writing its own response.
        If Not PreprocessWebPart(context, ModData, True, False, False) Then
            Return
        End If

        Dim ModKey As String = CStr(ModData.ModKey)

        DbColNames = GetModuleSlickGridColNames(ModKey, RetMsg)
        ' An empty column list is treated as no access, so no SQL is built or run.
        If Len(DbColNames) <= 0 Then
            SendJSON(ResultCodes.Error_NoAccess, "No access to grid columns.", "", False, True)
            Return
        End If

        Dim Action As String = context.Request.QueryString("Action")
        Dim PartSQL As String = WebPartParam(context, "PartSQL")

        ' The template's tokens are filled from ModData, ModKey and the permitted column names. An
        ' empty result means the template was rejected.
        Dim SQL As String = ProcessStrTokensSlickGrid(PartSQL, ModData, ModKey, DbColNames)

        If Len(SQL) <= 0 Then
            ModuleLog("Error in SyveVex.JSON_SlickGridDataProvider.ashx.ProcessSQL() Invalid query format: " & PartSQL, SeverityLvl.ErrorNotify, False, False)
            SendJSON(ResultCodes.Error_QueryFormatInvalid, "Invalid query format.", "", False, True)
            Return
        End If

        Select Case Action
            Case "GetData"
                If Len(SQL) > 0 Then
                    Dim DT As DataTable = Nothing

                    Dim JSONESReturn As Object = New System.Dynamic.ExpandoObject()
                    ExecSQLDR(SQL, DT, 240, False, "")
                    ' SafeCharCheck is read from ModData. A missing value counts as 0, and any
                    ' nonzero value turns on both JSONRetTbl flags.
                    JSONESReturn.Tbl = New JSONRetTbl(DT, NZInt(GetProperty(ModData, "SafeCharCheck", False), 0) <> 0, NZInt(GetProperty(ModData, "SafeCharCheck", False), 0) <> 0)
                    SendJSON_Dynamic(ResultCodes.Success, "", JSONESReturn, False, True)
                Else
                    SendJSON(ResultCodes.Error_QueryProcessingFailed, "Error processing select.", "", False, True)
                End If
            ' These actions run the built SQL with no column-level check. The SQL's own Success
            ' and RetMsg decide the outcome.
            Case "AddRow", "DelRow", "UpdRow", "Custom"
                ExecAndReturnResults(SQL, NZInt(GetProperty(ModData, "SafeCharCheck", False), 0) <> 0)
            Case "UpdRowFld"
                ' A single-field update is run only when the posted column key maps to the same
                ' database column as the posted field name.
                If Not CheckCanUpdRowFld(ModKey, ModData) Then
                    SendJSON(ResultCodes.Error_NoUpdate, "No permission to update field (check server logs for details).", "", False, True)
                    Return
                End If
                ExecAndReturnResults(SQL, NZInt(GetProperty(ModData, "SafeCharCheck", False), 0) <> 0)
            Case "AddRow_SGCfg"
                ' On success, the "SG" cache entry keyed by the posted SGModule is invalidated.
                ExecAndReturnResults(SQL, NZInt(GetProperty(ModData, "SafeCharCheck", False), 0) <> 0, "SG", {CStr(ModData.SGModule)})

            Case "DelRow_SGCfg"
                'look thru specified row IDs for delete, delete one by one
                Dim RowIDs() As String = Split(CStr(ModData.RowIDs), " ")
                Dim PrevID As String = ""
                ' Each ID is cut to its part before the last "|", and an ID equal to the one just
                ' before it is blanked. For example, "12|a 12|b 15|c" gives "12", "", "15", and
                ' ExecAndReturnResults skips the blank, so each key is invalidated once. Only
                ' adjacent repeats are caught.
                For iID As Integer = LBound(RowIDs) To UBound(RowIDs)
                    RowIDs(iID) = _GetLeftPart(RowIDs(iID))
                    If RowIDs(iID) = PrevID Then
                        RowIDs(iID) = ""
                    Else
                        PrevID = RowIDs(iID)
                    End If
                Next
                ExecAndReturnResults(SQL, NZInt(GetProperty(ModData, "SafeCharCheck", False), 0) <> 0, "SG", RowIDs)
            Case "UpdRowFld_SGCfg"
                If Not CheckCanUpdRowFld(ModKey, ModData) Then
                    SendJSON(ResultCodes.Error_NoUpdate, "No permission to update field (check server logs for details).", "", False, True)
                    Return
                End If
                ' The cache key is the RowID without its trailing "|..." part.
                ExecAndReturnResults(SQL, NZInt(GetProperty(ModData, "SafeCharCheck", False), 0) <> 0, "SG", {_GetLeftPart(CStr(ModData.RowID))})
            Case Else
                ' This also covers a missing Action, because a Nothing value matches no Case.
                SendJSON(ResultCodes.Error_InvalidAction, "AJAX Error-Please retry. If this happens again, please inform support.", "", False, True)
                Return
        End Select
        Exit Sub

ErrorHandler:
        ModuleLog("Error in BCMain.JSON_SlickGridDataProvider.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString(), SeverityLvl.ErrorNotify, False, False)
        SendJSON(ResultCodes.AjaxError, "AJAX Error-Please retry. If this happens again, please inform support.", "", False, True)
    End Sub

    ''' <summary>
    ''' Checks the posted ColID and FldName against each other. ColID and FldName are taken from the
    ''' top level, or else from FNData. Brackets are stripped from the field name, and the column
    ''' key is taken from ColID. The check passes only if CheckModuleSlickGridColAccess_DBColName
    ''' gives the same column name for that key, ignoring case and brackets. For example, ColID
    ''' "Grid|7" with FldName "[Qty]" passes only if column 7's database name is "Qty".
    ''' </summary>
    Private Function CheckCanUpdRowFld(ModKey As String, Data As Object) As Boolean
        Dim ColID As String = ""
        Dim ColKey As Integer = -1
        Dim FldName As String = ""

        ' FNData is used only when the top-level ColID and FldName pair was not both read.
        If GetProperty(Data, "ColID", ColID, True) AndAlso GetProperty(Data, "FldName", FldName, True) Then
            ColKey = GetColKey(ColID)
        ElseIf HasProperty(Data, "FNData") Then
            'Only 1 field
            If GetProperty(Data.FNData, "ColID", ColID, True) AndAlso GetProperty(Data.FNData, "FldName", FldName, True) Then
                ColKey = GetColKey(ColID)
            End If
        End If

        ' The length test keeps an empty name from reaching the bracket checks.
        If Len(FldName) > 0 AndAlso Left(FldName, 1) = "[" AndAlso Right(FldName, 1) = "]" Then
            FldName = Mid(FldName, 2, Len(FldName) - 2)
        End If

        If Len(FldName) <= 0 Then
            ModuleLog("CheckCanUpdRowFld (ModKey:" & ModKey & ", ColID:" & ColID & ", FldName:" & FldName & ") FldName cannot be blank", SeverityLvl.ErrorNotify, False, False)
            Return False
        End If

        ' This catches a ColID with no "|", which gives 0. It also catches -1, which stays when no
        ' ColID and FldName pair was read.
        If ColKey <= 0 Then
            ModuleLog("CheckCanUpdRowFld (ModKey:" & ModKey & ", ColID:" & ColID & ", FldName:" & FldName & ") could not get ColKey from ColID (ColID is in an invalid format)", SeverityLvl.ErrorNotify, False, False)
            Return False
        End If

        Dim ColDBName As String = CheckModuleSlickGridColAccess_DBColName(ModKey, ColKey, 2)
        If Left(ColDBName, 1) = "[" AndAlso Right(ColDBName, 1) = "]" Then
            ColDBName = Mid(ColDBName, 2, Len(ColDBName) - 2)
        End If

        If StrComp(ColDBName, FldName, CompareMethod.Text) <> 0 Then
            ModuleLog("CheckCanUpdRowFld (ModKey:" & ModKey & ", ColID:" & ColID & ", ColKey:" & ColKey & ", DBColName/FldName:" & ColDBName & "<>" & FldName & ") no permission to update field", SeverityLvl.ErrorNotify, False, False)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The SQL must return a first table whose first row has RetMsg, Success and DelIDs. An empty
    ''' first table makes Rows(0) throw, which is reported as Error_QueryExecFailed. A second table,
    ''' if present, is sent back as UpdIns.
    ''' </summary>
    Private Sub ExecAndReturnResults(SQL As String, SafeCharCheck As Boolean, Optional InvalidateCacheCategory As String = "", Optional InvalidateCacheKey() As String = Nothing)
        On Error GoTo ErrorHandler
        Dim ds As DataSet = Nothing
        ExecSQLDR(SQL, ds, 240, False, "")
        If ds.Tables.Count > 0 Then
            Dim dt As DataTable = ds.Tables(0)
            RetMsg = NZStr(dt.Rows(0)("RetMsg"), "")
            Dim Success As Integer = NZInt(dt.Rows(0)("Success"), 0)
            If Success <> 0 Then
                Dim JSONESReturn As Object = New System.Dynamic.ExpandoObject()
                Dim DelID As String = NZStr(dt.Rows(0)("DelIDs"), "")
                If Len(DelID) > 0 Then
                    ' Deleted IDs are joined with "•". For example, "3•8" is sent as Del
                    ' ["3","8"].
                    JSONESReturn.Del = Split(DelID, "•")
                End If
                If ds.Tables.Count >= 2 Then
                    JSONESReturn.UpdIns = New JSONRetTbl(ds.Tables(1), SafeCharCheck, SafeCharCheck)
                End If
                ' Caches are cleared only after the SQL reports success, and blank keys are
                ' skipped.
                If Not (InvalidateCacheKey Is Nothing) Then
                    For iKey As Integer = LBound(InvalidateCacheKey) To UBound(InvalidateCacheKey)
                        If Len(InvalidateCacheKey(iKey)) > 0 Then
                            InvalidateCacheFileDependency(InvalidateCacheCategory, InvalidateCacheKey(iKey))
                        End If
                    Next
                End If
                SendJSON_Dynamic(ResultCodes.Success, RetMsg, JSONESReturn, False, True)
            Else
                ModuleLog("ExecAndReturnResults not successful: " & RetMsg & vbNewLine & "SQL: " & SQL, SeverityLvl.ErrorNotify, False, False)
                SendJSON(ResultCodes.Error_NoUpdate, RetMsg, "", False, True)
            End If
        Else
            ModuleLog("Err in ExecAndReturnResults SQL: " & SQL, SeverityLvl.ErrorNotify, False, False)
            SendJSON(ResultCodes.Error_QueryNoResults, "Instruction failed-this error has been logged, please check with support", "", False, True)
        End If
        Exit Sub

ErrorHandler:
        ModuleLog("Err " & Err.Number & " in ExecAndReturnResults: " & Err.Description & vbNewLine & "SQL: " & SQL, SeverityLvl.ErrorNotify, False, False)
        SendJSON(ResultCodes.Error_QueryExecFailed, "Instruction failed-this error has been logged, please check with support", "", False, True)
    End Sub

    ''' <summary>
    ''' Reads the key after the last "|". For example, "Grid|Name|7" gives 7. No "|" gives 0, which
    ''' CheckCanUpdRowFld rejects.
    ''' </summary>
    Private Function GetColKey(Input As String) As Integer
        'ColID ends with |ColKey
        Dim p As Integer = InStrRev(Input, "|")
        If p > 0 Then
            Return NZInt(Mid(Input, p + 1), 0)
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Drops everything from the last "|" onward. For example, "a|b|c" gives "a|b", and an ID with
    ''' no "|" comes back unchanged.
    ''' </summary>
    Private Function _GetLeftPart(ID As String) As String
        Dim p As Integer = InStrRev(ID, "|")
        If p > 0 Then
            Return Mid(ID, 1, p - 1)
        End If
        Return ID
    End Function

    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            ' A new handler instance is used for each request, so the instance fields start fresh
            ' each time.
            Return False
        End Get
    End Property
End Class
