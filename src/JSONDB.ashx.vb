Imports IGWebAppSecure
Imports PetersDatePackage

Imports System.Web
Imports System.Web.Services
Imports System.Web.SessionState
Imports System.Dynamic
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization

Public Class JSONDB
    Implements System.Web.IHttpHandler, IReadOnlySessionState

    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        On Error GoTo L0

        'Check for AsyncKey in query string
        Dim AsyncKey As String = context.Request.QueryString("AsyncKey")

        If Len(AsyncKey) > 0 Then
            'Run an Asynchronous process
            ProcessAsyncSQL(context, AsyncKey)
        Else
            'Default ProcessSQL act (synchronous execution attempt through DB)
            ProcessSQL(context)
        End If

        Exit Sub

L0:
        ModuleLog("Error in SyveVex.JSONDB.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotify, False, False)
        SendJSON(ResultCodes.Custom, "AJAX Error-Please retry. If this happens again, please inform support.", "", False, True)
        Exit Sub
    End Sub


    Private Sub ProcessAsyncSQL(ByRef context As System.Web.HttpContext, ByRef AsyncKey As String)
        Dim ExistingRequestID As Guid

        On Error GoTo L0

        Dim PartObj As Object = Nothing

        If Not PreprocessWebPart(context, PartObj, True, False, False) Then
            Exit Sub
        End If

        Dim RequestID As Guid = Nothing
        Dim RetObj As Object
        Dim RetVal As Integer = 10000
        Dim RunStatus As String = ""
        RetObj = Nothing
        Dim MyLoginID As Integer

        MyLoginID = IGWebAppSecure.Main.GetCurrentLoginID()

        'Check if RequestID was specified in query string
        If HasProperty(PartObj, "RequestID") Then
            ModuleLog("ProcessAsyncSQL Has RequestID:" & CStr(PartObj.RequestID), SeverityLvl.DebugInfo, True, False)

            If Not Guid.TryParse(CStr(PartObj.RequestID), RequestID) Then
                'Invalid RequestID
                SendJSON(10112, "Invalid RequestID format (GUID).", "", False, True)
                Exit Sub
            End If
        End If

        'Check if we already have a RequestID (from PartObj)
        If RequestID <> Nothing Then
            'Existing Request...   See if complete
            If GetAsyncResultByRequestID(RequestID, MyLoginID, RetVal, RunStatus, RetObj) Then
                ModuleLog("ProcessAsyncSQL RequestID Exists - RunStatus:" & RunStatus, SeverityLvl.DebugInfo, True, False)
                If StrComp(RunStatus, "Queued", CompareMethod.Text) = 0 Then
                    Call WakeEventSvc()
                End If

                'Return the result
                SendJSON_Dynamic(RetVal, RunStatus, RetObj, False, True)
                Exit Sub
            End If
        End If

        AsyncKey = ProcessStrTokens(AsyncKey, PartObj, Nothing, Nothing)

        If Len(AsyncKey) <= 0 Then
            'Invalid AsyncKey
            ModuleLog("Error in SyveVex.JSONDB.ashx.ProcessAsyncSQL() Invalid AsyncKey format.", SeverityLvl.ErrorNotify, False, False)
            SendJSON(10111, "Invalid AsyncKey format.", "", False, True)
            Exit Sub
        End If

        Dim FindDupSQL As String = "SELECT TOP 1 RequestID FROM tblSvcEventsOnDemand2 WHERE RunKey=" & SQLQuotes(AsyncKey, DBType.DBStringN) & " AND RunDateEnd IS NULL;"

        ExistingRequestID = CType(ExecSQLScalar(FindDupSQL, 240, False, ""), Guid)

        If ExistingRequestID <> Nothing Then
            ModuleLog("ProcessAsyncSQL Existing Async Exists RequestID:" & ExistingRequestID.ToString, SeverityLvl.DebugInfo, True, False)
            If GetAsyncResultByRequestID(ExistingRequestID, MyLoginID, RetVal, RunStatus, RetObj) Then
                ModuleLog("ProcessAsyncSQL RunStatus:" & RunStatus, SeverityLvl.DebugInfo, True, False)
                If StrComp(RunStatus, "Queued", CompareMethod.Text) = 0 Then
                    Call WakeEventSvc()
                End If

                'Return the result
                SendJSON_Dynamic(RetVal, RunStatus, RetObj, False, True)
                Exit Sub
            End If
        End If

        'If we do not already have a RequestID, create one now
        If RequestID = Nothing Then
            RequestID = Guid.NewGuid
        End If

        ModuleLog("ProcessAsyncSQL New Request", SeverityLvl.DebugInfo, True, False)

        Dim PartSQL As String = WebPartParam(context, "PartSQL")
        If Len(PartSQL) = 0 Then
            'Backward Compatibility: look for legacy parameter Action 
            PartSQL = WebPartParam(context, "Action")
        End If

        'Process tokens in PartSQL as TEXT
        Dim SQL As String = ProcessStrTokens(PartSQL, PartObj, AsyncKey, RequestID)

        If Len(SQL) <= 0 Then
            'Invalid query
            ModuleLog("Error in SyveVex.JSONDB.ashx.ProcessAsyncSQL() Invalid query format: " & PartSQL, SeverityLvl.ErrorNotify, False, False)
            SendJSON(10113, "Invalid query format.", "", False, True)
            Exit Sub
        End If

        'Create the Async request
        Dim QueueSQL As String = "DECLARE @Success bit; EXEC dbo.spSvc_QueueAsyncSQL " & SQLQuotes(RequestID.ToString, DBType.DBStringN) & ", " & MyLoginID & ", " & SQLQuotes(AsyncKey, DBType.DBStringN) & ", " & SQLQuotes(SQL, DBType.DBStringN) & ", @Success OUTPUT; SELECT @Success AS Success;"

        If NZInt(ExecSQLScalar(QueueSQL, 240, False, ""), 0) <> 0 Then
            'Successful
            Call WakeEventSvc()

            If GetAsyncResultByRequestID(RequestID, MyLoginID, RetVal, RunStatus, RetObj) Then
                'Return the result
                SendJSON_Dynamic(RetVal, RunStatus, RetObj, False, True)
            Else
                'Failed returning result
                SendJSON(10114, "Error queuing SQL to run.", "", False, True)
            End If
        Else
            'Error queueing SQL
            SendJSON(10115, "Error queuing SQL to run.", "", False, True)
        End If

        Exit Sub

L0:
        ModuleLog("Error in SyveVex.JSONDB.ashx.ProcessAsyncSQL() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotify, False, False)
        Err.Raise(1102)
        Exit Sub
    End Sub
    Private Function GetAsyncResultByRequestID(ByVal RequestID As Guid, ByVal MyLoginID As Integer, ByRef RetVal As Integer, ByRef RunStatus As String, ByRef RetObj As Object) As Boolean
        RetObj = Nothing
        RetVal = 10000
        RunStatus = ""

        Dim GetAsyncSQL As String = "DECLARE @ReqExists bit, @RequestorLoginID int, @RunStatus nvarchar(50), @CreatedDate datetime, @RunDate datetime, @RunDateEnd datetime, @RetVal int, @RetMsg nvarchar(max); EXEC dbo.spSvc_GetAsyncSQLResult " & SQLQuotes(RequestID.ToString, DBType.DBStringN) & ", " & MyLoginID & ", @ReqExists OUTPUT, @RequestorLoginID OUTPUT, @RunStatus OUTPUT, @CreatedDate OUTPUT, @RunDate OUTPUT, @RunDateEnd OUTPUT, @RetVal OUTPUT, @RetMsg OUTPUT; SELECT @ReqExists AS ReqExists, @RunStatus AS RunStatus, @CreatedDate AS CreatedDate, @RunDate AS RunDate, @RunDateEnd AS RunDateEnd, @RetVal AS RetVal, @RetMsg AS RetMsg;"
        Dim DT As DataTable = Nothing

        If ExecSQLDR(GetAsyncSQL, DT, 240, False, "") > 0 Then
            If NZInt(DT.Rows(0).Item("ReqExists"), 0) Then
                RetVal = NZInt(DT.Rows(0).Item("RetVal"), 0)
                RunStatus = NZStr(DT.Rows(0).Item("RunStatus"), "")

                'Return the result
                RetObj = New ExpandoObject
                RetObj.RequestID = RequestID
                RetObj.CreatedDate = DT.Rows(0).Item("CreatedDate")
                RetObj.RunDate = DT.Rows(0).Item("RunDate")
                RetObj.RunDateEnd = DT.Rows(0).Item("RunDateEnd")

                'Return any error/success message
                RetObj.RetMsg = NZStr(DT.Rows(0).Item("RetMsg"), "")

                Return True
            End If
        End If

        Return False
    End Function

    Private Sub ProcessSQL(ByRef context As System.Web.HttpContext)
        Dim RequestID As Guid = Nothing

        On Error GoTo L1

        Dim PartObj As Object = Nothing

        If Not PreprocessWebPart(context, PartObj, True, False, False) Then
            Exit Sub
        End If

        'Check for Query Definition
        Dim PartSQL As String = WebPartParam(context, "PartSQL")
        If Len(PartSQL) = 0 Then
            'Backward Compatibility: look for legacy parameter Action 
            PartSQL = WebPartParam(context, "Action")
        End If

        'Replace tokens in the Query Definition
        '  NOTE: CANNOT use SQLQuotes to sanitize values for the queries in this parameter in this manner for security purposes (stacking, code injection)
        '    Rather, use tokens with parameters.  Just place tokens in the query for what you want to be substituted
        Dim SQL As String = ProcessStrTokens(PartSQL, PartObj, Nothing, RequestID)

        'Validate SQL
        If Len(SQL) <= 0 Then
            'Invalid query
            ModuleLog("Error in SyveVex.JSONDB.ashx.ProcessSQL() Invalid query format: " & PartSQL, SeverityLvl.ErrorNotify, False, False)
            SendJSON(ResultCodes.Error_QueryFormatInvalid, "Invalid query format.", "", False, True)
            Exit Sub
        End If

        'Execute the Query
        Dim DS As DataSet = Nothing
        Dim RetVal As Integer = ExecSQLDR(SQL, DS, 240, False, "")
        If RetVal >= 0 Then
            'Successful!
            Dim DT As DataTable
            Dim RowData, QRowData As Object, ITbls() As JSONRetTbl, RowData1 As Object

            'Build return JSON (with comma separated result sets if more than one)
            Select Case DS.Tables.Count
                Case 0
                    'Buid JSON to return to caller = just the RetVal
                    SendJSON(ResultCodes.Success, "", RetVal, False, True)
                Case 1
                    'See if the DataTable can be expressed as simple JSON
                    DT = DS.Tables(0)
                    If DT.Rows.Count = 1 Then
                        'singular object (or scalar - haven't implemented scalar yet)

                        'Check for special ZenmeRia Single Object format
                        'If Resultset has only 2 fields and is named "Success" and "RetMsg" then we assume this is to send a success result with a success message to display
                        '  This is used for simpler proc logic, rather than signalling with a return value
                        If DT.Columns.Count = 2 AndAlso DT.Columns.Contains("RetMsg") Then
                            If DT.Columns.Contains("Success") Then
                                If NZInt(DT.Rows(0).Item("Success"), 0) Then
                                    'Successful
                                    SendJSON(ResultCodes.Success, NZStr(DT.Rows(0).Item("RetMsg"), ""), "", False, True)
                                    Exit Sub
                                Else
                                    'Not successful
                                    SendJSON(ResultCodes.Custom, NZStr(DT.Rows(0).Item("RetMsg"), ""), "", False, True)
                                    Exit Sub
                                End If
                            ElseIf DT.Columns.Contains("RetVal") Then
                                'Processing retval
                                SendJSON(NZInt(DT.Rows(0).Item("RetVal"), 0), NZStr(DT.Rows(0).Item("RetMsg"), ""), "", False, True)
                                Exit Sub
                            Else
                                'Build JSON to return to caller
                                RowData = New ExpandoObject
                                RowData.Tbl = New JSONRetTbl(DT, False, False)
                                SendJSON_Dynamic(ResultCodes.Success, "", RowData, False, True)

                                Exit Sub
                            End If
                        ElseIf DT.Columns.Count = 3 AndAlso DT.Columns.Contains("RetVal") AndAlso DT.Columns.Contains("RetMsg") AndAlso DT.Columns.Contains("RetData") Then
                            'Build JSON to return to caller
                            SendJSON(NZInt(DT.Rows(0).Item("RetVal"), 0), NZStr(DT.Rows(0).Item("RetMsg"), ""), NZStr(DT.Rows(0).Item("RetData"), ""), False, True)
                        Else
                            'Build JSON to return to caller
                            RowData = New ExpandoObject
                            RowData.Tbl = New JSONRetTbl(DT, False, False)
                            SendJSON_Dynamic(ResultCodes.Success, "", RowData, False, True)
                        End If
                    Else
                        'No rows or multiple rows

                        'Build JSON to return to caller
                        RowData1 = New ExpandoObject
                        RowData1.Tbl = New JSONRetTbl(DT, False, False)
                        SendJSON_Dynamic(ResultCodes.Success, "", RowData1, False, True)
                    End If
                Case Else
                    'There is more than 1 resultset, so return all resultsets
                    QRowData = New ExpandoObject
                    ReDim ITbls(-1)
                    For Each DT In DS.Tables
                        ReDim Preserve ITbls(UBound(ITbls) + 1)
                        ITbls(UBound(ITbls)) = New JSONRetTbl(DT, False, False)
                    Next
                    QRowData.Tbls = ITbls

                    'Send return JSON
                    SendJSON_Dynamic(ResultCodes.Success, "", QRowData, False, True)
            End Select
        Else
            'Invalid query
            ModuleLog("Error in SyveVex.JSONDB.ashx.ProcessSQL() Invalid query format: " & SQL, SeverityLvl.ErrorNotify, False, False)
            SendJSON(ResultCodes.Error_QueryExecFailed, "Invalid query format.", "", False, True)
        End If

        Exit Sub
L1:
        ModuleLog("Error in SyveVex.JSONDB.ashx.ProcessSQL() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotify, False, False)
        Err.Raise(1101)
        Exit Sub
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
