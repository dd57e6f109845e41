Imports IGWebAppSecure
Imports PetersDatePackage

Imports System.Web
Imports System.Web.Services
Imports System.Web.SessionState
Imports System.Dynamic
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization

Public Class JSONDB_CrystalDashXML
    Implements System.Web.IHttpHandler, IReadOnlySessionState

    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        On Error GoTo L0

        Dim PartObj As Object = Nothing

        'Authenticates and performs variable substitutions and any required permissions checking
        If Not PreprocessWebPart(context, PartObj, True, False, False) Then
            Exit Sub
        End If

        'Check for Query Definition
        Dim PartSQL As String = WebPartParam(context, "PartSQL")
        If Len(PartSQL) = 0 Then
            'Backward Compatibility: look for legacy parameter Action 
            PartSQL = WebPartParam(context, "Action")
        End If

        Dim i As Integer

        'Replace tokens in the Query Definition with values from PartObj (session, non-query parameters), if needed
        Dim ITokens() As String = PartSQL.Split(New String() {"{{"}, StringSplitOptions.None)
        Dim SubStr As String, QueryStr As String, WhichSub As String, Value As String
        QueryStr = ""
        For Each SubStr In ITokens
            i = InStr(SubStr, "}}")
            If i > 0 Then
                'Found a substitution to process
                WhichSub = Left(SubStr, i - 1)
                Value = ""
                If Len(WhichSub) > 0 Then
                    If StrComp(WhichSub, "@@LoginID", CompareMethod.Text) = 0 Then
                        'LoginID is required or authentication failed, so append it here for convenience
                        QueryStr = QueryStr & CStr(IGWebAppSecure.Main.GetCurrentLoginID) & Mid(SubStr, i + 2)
                    ElseIf StrComp(WhichSub, "@@Username", CompareMethod.Text) = 0 Then
                        'CUSTOM FUNCTION - DO NOT ALLOW USERS TO ARBITRARILY ACCESS BY NAME
                        QueryStr = QueryStr & SQLQuotes(IGWebAppSecure.Main.GetCurrentUserName, DBType.DBStringN) & Mid(SubStr, i + 2)
                    ElseIf GetProperty(PartObj, WhichSub, Value, True) Then
                        'Good so far (Value = defined value)
                        QueryStr = QueryStr & SQLQuotes(Value, DBType.DBStringN) & Mid(SubStr, i + 2)
                    Else
                        'Invalid query definition
                        '  NOTE: CANNOT use SQLQuotes to sanitize values for the queries in this parameter in this manner for security purposes (stacking, code injection)
                        '    Rather, use tokens with parameters.  Just place tokens in the query for what you want to be substituted
                        ModuleLog("Error in BCMain.JSONDB_CrystalDashXML.ashx.ProcessRequest() : Invalid query format : " & PartSQL, SeverityLvl.ErrorNotify, False, False)
                        EndErr("Invalid query format")
                        Exit Sub
                    End If
                Else
                    'Invalid query definition
                    ModuleLog("Error in BCMain.JSONDB_CrystalDashXML.ashx.ProcessRequest() : Invalid query format : " & PartSQL, SeverityLvl.ErrorNotify, False, False)
                    EndErr("Invalid query format.")
                    Exit Sub
                End If
            Else
                'Just a normal string
                QueryStr = QueryStr & SubStr
            End If
        Next

        If Len(QueryStr) > 0 Then
            'We have a query to run
            Dim DS As DataSet = Nothing
            Dim RetVal As Integer = ExecSQLDR(QueryStr, DS, 240, False, "")
            If RetVal >= 0 Then
                'Successful!

                'Set Crystal Report Sheet/Tab Names as required
                Dim TableCount As Integer = DS.Tables.Count
                If TableCount = 0 Then
                    ModuleLog("Error in BCMain.JSONDB_CrystalDashXML.ashx.ProcessRequest() : No tables returned for query : " & QueryStr, SeverityLvl.ErrorNotify, False, False)
                    EndErr("Invalid query format..")
                    Exit Sub
                End If

                Dim idx As Integer = 0
                Dim CurrentTable As DataTable, SN As String

                'Loop through each Table
                For Each CurrentTable In DS.Tables
                    idx += 1
                    SN = context.Request.QueryString("SN" & CStr(idx))
                    If Len(SN) = 0 Then
                        SN = "Sheet" & CStr(idx)
                    End If

                    'Change name of DataTable to SN
                    CurrentTable.TableName = SN
                    CurrentTable.AcceptChanges()
                Next

                'Send Crystal DashXML
                Call SendCrystalDashXML(DS)
            Else
                'Invalid query definition
                ModuleLog("Error in BCMain.JSONDB_CrystalDashXML.ashx.ProcessRequest() : Invalid query format : " & QueryStr, SeverityLvl.ErrorNotify, False, False)
                EndErr("Invalid query format...")
            End If
        Else
            'Invalid query definition
            ModuleLog("Error in BCMain.JSONDB_CrystalDashXML.ashx.ProcessRequest() : Invalid query format : " & PartSQL, SeverityLvl.ErrorNotify, False, False)
            EndErr("Invalid query format....")
        End If

        Exit Sub
L0:
        If TypeOf Err.GetException() Is System.Threading.ThreadAbortException Then Exit Sub
        ModuleLog("Error in BCMain.JSONDB_CrystalDashXML.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotify, False, False)
        EndErr("Error-Please retry. If this happens again, please inform support.")
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Private Sub EndErr(ByVal ErrMsg As String)
        HttpContext.Current.Response.ClearContent()
        HttpContext.Current.Response.Write(ErrMsg)
        HttpContext.Current.Response.End()
    End Sub
End Class
