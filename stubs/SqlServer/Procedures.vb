' Stands in for the stored procedures and scalar functions of the BCMain SQL Server database,
' run as code over the SQLite tables made from src/App_Data/Schema.sql.
Imports System.Globalization
Imports System.Text.RegularExpressions

Public Module Procedures
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    ' Parameters of each procedure in order ("*" = OUTPUT): fnMain_CheckDBObjectExistsType and fnMain_GetSPExecSQL read them.
    Private Const Sigs As String = "spMain_CheckTabAccessControl ModuleKey TabKey TabParam ReqByLoginID CanAccess*|spMain_GetTabs ModuleKey ReqByLoginID ReturnDisabledItems TabParam|" &
        "spMain_Redirect_GetURL RGUID ReqByLoginID RedirectURL* ErrMsg*|spMain_GetModuleTableCols ModuleKey ReqByLoginID IncludeDisabled|spMain_GetModuleSlickGridCols ModuleKey ReqByLoginID IncludeDisabled|" &
        "spMain_GetWidgets ReqByLoginID Module Category IDs|spMain_ImportDetails_Get ReqByLoginID Mods|spMain_ImportStep01Begin ReqByLoginID ImportID TmpImportID ImportFileName ImportParam1 ImportParam2 ImportParam3 ImportRunID* RetMsg*|" &
        "spMain_ExecuteImportSP|spFM2_EXTModule_GetURLPath RootID ID URLPath*|spSvc_QueueAsyncSQL RequestID ReqByLoginID AsyncKey SQL Success*|" &
        "spSvc_GetAsyncSQLResult RequestID ReqByLoginID ReqExists* RequestorLoginID* RunStatus* CreatedDate* RunDate* RunDateEnd* RetVal* RetMsg*"

    Public Function RunProcedure(Db As SqliteConnection, Name As String, Args As Object(), Results As List(Of DataTable)) As Boolean
        Dim a As Object() = If(Args, New Object() {})
        Select Case Clean(Name).ToLowerInvariant()
            Case "spmain_redirect_geturl" : RedirectGetURL(Db, a)
            Case "spfm2_extmodule_geturlpath" : SetOut(a, 2, V(Db, "SELECT URLPath FROM tblFM2EXTModule WHERE RootID=@p0 AND ID=@p1", S(a, 0), S(a, 1)))
            Case "spmain_checktabaccesscontrol" : SetOut(a, 4, Tabs(Db, S(a, 0), N(a, 3), False, "").Select("TabKey=" & N(a, 1)).Length > 0)
            Case "spmain_gettabs" : Results.Add(Tabs(Db, S(a, 0), N(a, 1), N(a, 2) <> 0, S(a, 3)))
            Case "spmain_getmoduletablecols" : Results.Add(Tbl(Db, "ColKey:i,UIColName,DBColName,DBColType,ReadOnly:b,UIColWidth:i,OtherData1,UIEditControl,UIEditControlData,UIEditControlData2,UIEditControlData3,UIEditControlData4,Disabled:b",
                "SELECT ColKey, IFNULL(UIColName,''), DBColName, IFNULL(DBColType,''), ReadOnly, UIColWidth, IFNULL(OtherData1,''), IFNULL(UIEditControl,''), IFNULL(UIEditControlData,''), IFNULL(UIEditControlData2,''), IFNULL(UIEditControlData3,''), IFNULL(UIEditControlData4,''), Disabled" &
                " FROM tblMainTableCols C WHERE Module=@p0 AND (@p2<>0 OR Disabled=0) AND " & Acc("tblMainTableCols", "C.ColKey", "@p1") & " ORDER BY DispOrder, ColKey", S(a, 0), N(a, 1), N(a, 2)))
            Case "spmain_getmoduleslickgridcols"
                Results.Add(Tbl(Db, "ColKey:i,DBColName,UIColName,UIColWidth:f,UIColMinWidth:i,UIColMaxWidth:i,UIFormatter,UIEditor,ReadOnly:b,UIOthParams,Disabled:b",
                    "SELECT ColKey, DBColName, IFNULL(UIColName,''), UIColWidth, UIColMinWidth, UIColMaxWidth, IFNULL(UIFormatter,''), IFNULL(UIEditor,''), ReadOnly, IFNULL(UIOthParams,''), Disabled" &
                    " FROM tblMainSlickGridCols C WHERE Module=@p0 AND (@p2<>0 OR Disabled=0) AND " & Acc("tblMainSlickGridCols", "C.ColKey", "@p1") & " ORDER BY DispOrder, ColKey", S(a, 0), N(a, 1), N(a, 2)))
                ' Then the names of the grid's lookup lists (tblMainLookup categories "<ModuleKey>|<name>") and a table per list.
                Dim Lists As DataTable = Tbl(Db, "TableName", "SELECT DISTINCT SUBSTR(LookupCat, LENGTH(@p0)+2) FROM tblMainLookup WHERE SUBSTR(LookupCat, 1, LENGTH(@p0)+1)=@p0||'|' ORDER BY 1", S(a, 0))
                Results.Add(Lists)
                For Each r As DataRow In Lists.Rows : Results.Add(Tbl(Db, "LookupKey,Description", "SELECT LookupKey, Description FROM tblMainLookup WHERE LookupCat=@p0 ORDER BY LookupKey", S(a, 0) & "|" & Str(r(0)))) : Next
            Case "spmain_getwidgets" : Results.Add(Tbl(Db, "WidgetID,Module,Category,WidgetType,WidgetHTML,DispOrder:i",
                "SELECT WidgetID, Module, Category, WidgetType, WidgetHTML, DispOrder FROM tblMainWidgets W WHERE (@p1='' OR Module=@p1) AND (@p2='' OR Category=@p2)" &
                " AND (@p3='' OR ','||REPLACE(@p3,' ','')||',' LIKE '%,'||WidgetID||',%') AND " & Acc("tblMainWidgets", "W.WidgetID", "@p0") & " ORDER BY DispOrder, WidgetID", N(a, 0), S(a, 1), S(a, 2), S(a, 3)))
            Case "spmain_importdetails_get" : Results.Add(ImportDetails(Db, S(a, 1)))
            Case "spmain_importstep01begin" : ImportBegin(Db, a)
            Case "spmain_executeimportsp" : ExecuteImports(Db)
            Case "spsvc_queueasyncsql" : QueueAsync(Db, a)
            Case "spsvc_getasyncsqlresult" : GetAsync(Db, a)
            Case Else : Return False
        End Select
        Return True
    End Function

    Public Function RunFunction(Db As SqliteConnection, Name As String, Args As Object(), ByRef Result As Object) As Boolean
        Dim a As Object() = If(Args, New Object() {})
        Dim Fn As String = Clean(Name)
        Select Case Fn.ToLowerInvariant()
            Case "fnmain_checkdbobjectexiststype" : Result = ObjType(Db, S(a, 0))
            Case "fnmain_getspexecsql" : Result = SPExecSQL(S(a, 0), S(a, 1))
            Case "fnmain_checkmoduletablecolaccesscontrol" : Result = If(IsNull(ColDBName(Db, "tblMainTableCols", a)), 0, 1)
            Case "fnmain_checkmoduleslickgridcolaccesscontrol" : Result = If(IsNull(ColDBName(Db, "tblMainSlickGridCols", a)), 0, 1)
            Case "fnmain_checkmoduleslickgridcolac_dbcolname" : Result = ColDBName(Db, "tblMainSlickGridCols", a)
            Case "fnpjt_ismyproject" : Result = If(CLng(V(Db, "SELECT COUNT(*) FROM tblPJTProjectMembers WHERE ProjectID=@p0 AND RoleID=@p1 AND (@p2='' OR MemberType=@p2)", N(a, 0), N(a, 1), S(a, 2))) > 0, 1, 0)
            Case "fnsec_getwebpartsecgroups" : Result = String.Join("|", Rows(Db, "SELECT G.GroupName FROM tblSecObjectAccess A JOIN tblSecGroups G ON G.GroupID=A.GroupID WHERE A.ObjType='tblSecWebParts' AND A.ObjKey=@p0 ORDER BY G.GroupName", S(a, 0)).Select(Function(r) Str(r(0))))
            Case Else : Return TabFunction(Db, Fn, a, Result)
        End Select
        Return True
    End Function

    ' fn<Prefix>_GetTabData<Type>(TabParam, AllQS, LoginID) -> "Title•Subtitle"; fn<Prefix>_GetDynamicTab<Type>(DynamicTabParam, TabParam, LoginID)
    ' -> "TabType•Title•Subtitle", empty when the login sees no tab of that type. Defined as rows of tblMainTabData, the stand-in's own table
    ' ({{TabParam}}, {{DynamicTabParam}} and, for tab data, {{AllQS}} in a title or subtitle are the arguments).
    Public Const TabDataTable As String = "CREATE TABLE tblMainTabData (ModulePrefix nvarchar(100) NOT NULL, FnType nvarchar(20) NOT NULL, TabType nvarchar(100) NOT NULL, " &
        "DynTabType nvarchar(100) DEFAULT N'', Title nvarchar(400) DEFAULT N'', Subtitle nvarchar(400) DEFAULT N'', PRIMARY KEY (ModulePrefix, FnType, TabType))"
    Private Function TabFunction(Db As SqliteConnection, Name As String, a As Object(), ByRef Result As Object) As Boolean
        Dim m As Match = Regex.Match(Name, "^fn(\w+?)_(GetTabData|GetDynamicTab)(\w+)$", RegexOptions.IgnoreCase)
        If Not m.Success Then Return False
        Dim Dyn As Boolean = m.Groups(2).Value.Length > 10
        Dim r As Object() = Rows(Db, "SELECT DynTabType, Title, Subtitle FROM tblMainTabData WHERE ModulePrefix=@p0 AND FnType=@p1 AND TabType=@p2", m.Groups(1).Value, If(Dyn, "DynamicTab", "TabData"), m.Groups(3).Value).FirstOrDefault()
        If r Is Nothing Then Return False
        Dim FillTokens As Func(Of Object, String) = Function(x) Str(x).Replace("{{TabParam}}", S(a, If(Dyn, 1, 0))).Replace("{{DynamicTabParam}}", If(Dyn, S(a, 0), "")).Replace("{{AllQS}}", If(Dyn, "", S(a, 1)))
        If Not Dyn Then
            Result = FillTokens(r(1)) & "•" & FillTokens(r(2))
        ElseIf Tabs(Db, Replace(m.Groups(1).Value & ".", "..", ".") & Str(r(0)), N(a, 2), False, S(a, 1)).Rows.Count > 0 Then
            Result = Str(r(0)) & "•" & FillTokens(r(1)) & "•" & FillTokens(r(2))
        Else
            Result = ""
        End If
        Return True
    End Function

    ' Tabs of a module key in display order; without ReturnDisabled only those enabled and open to the login, else all, flagged Disabled.
    Private Function Tabs(Db As SqliteConnection, ModuleKey As String, LoginID As Long, ReturnDisabled As Boolean, TabParam As String) As DataTable
        Dim Ok As String = "(Disabled=0 AND " & Acc("tblMainTabs", "T.TabKey", "@p1") & ")"
        Return Tbl(Db, "TabKey:i,TabTitle,TabURL,Disabled:b", "SELECT TabKey, IFNULL(TabTitle,''), REPLACE(IFNULL(TabURL,''),'{{TabParam}}',@p3), CASE WHEN " & Ok & " THEN 0 ELSE 1 END" &
            " FROM tblMainTabs T WHERE ModuleKey=@p0 AND (@p2<>0 OR " & Ok & ") ORDER BY DispOrder, TabKey", ModuleKey, LoginID, If(ReturnDisabled, 1, 0), TabParam)
    End Function

    ' An object listed in tblSecObjectAccess (ObjType = its table) is open to members of its groups only; an unlisted one to every login.
    Private Function Acc(ObjType As String, KeyExpr As String, LoginParam As String) As String
        Dim Listed As String = "FROM tblSecObjectAccess A WHERE A.ObjType='" & ObjType & "' AND A.ObjKey=" & KeyExpr
        Return "(NOT EXISTS (SELECT 1 " & Listed & ") OR EXISTS (SELECT 1 " & Listed & " AND A.GroupID IN (SELECT GroupID FROM tblSecGroupMembers WHERE LoginID=" & LoginParam & ")))"
    End Function

    ' (ModuleKey, ColKey, Permission 1 view / 2 update, LoginID) -> DBColName of the column when the login has that permission, else NULL.
    Private Function ColDBName(Db As SqliteConnection, Table As String, a As Object()) As Object
        Return V(Db, "SELECT DBColName FROM " & Table & " C WHERE Module=@p0 AND ColKey=@p1 AND Disabled=0 AND (@p2<2 OR ReadOnly=0) AND " & Acc(Table, "C.ColKey", "@p3"), S(a, 0), N(a, 1), N(a, 2), N(a, 3))
    End Function

    Private Sub RedirectGetURL(Db As SqliteConnection, a As Object())
        Dim g As Guid, r As Object() = Nothing, Msg As String = Nothing
        If Guid.TryParse(S(a, 0), g) Then r = Rows(Db, "SELECT RedirectURL, CASE WHEN ExpiresOn<@p1 THEN 1 ELSE 0 END, IFNULL(LoginID,0) FROM tblMainRedirect WHERE RGUID=@p0", GuidStr(g), NowS()).FirstOrDefault()
        If r Is Nothing OrElse Str(r(0)).Length = 0 Then
            Msg = "Redirect not found."
        ElseIf CLng(r(1)) <> 0 Then
            Msg = "Redirect has expired."
        ElseIf CLng(r(2)) > 0 AndAlso CLng(r(2)) <> N(a, 1) Then
            Msg = "Redirect not available to this login."
        End If
        SetOut(a, 2, If(Msg Is Nothing, r(0), Nothing))
        SetOut(a, 3, Msg)
    End Sub

    ' Import setup rows of the modules ('|' list, % = all); a multi-upload import shows its latest run from tblMainImportHistory.
    Private Function ImportDetails(Db As SqliteConnection, Mods As String) As DataTable
        Dim M As String() = Mods.Split("|"c).Select(Function(x) x.Trim()).Where(Function(x) x.Length > 0).ToArray()
        Dim Sql As String = "SELECT S.ImportID, S.Module, S.ImportDescription, IFNULL(H.ImportRunID,0)"
        For Each c In {"ImportStatus", "StartTime", "EndTime", "ResultMsg"} : Sql &= ", CASE WHEN H.ImportRunID IS NULL THEN S." & c & " ELSE H." & c & " END" : Next
        Sql &= ", L.DispName FROM tblMainImportSetup S LEFT JOIN tblMainImportHistory H ON S.MultiUpload<>0 AND H.ImportRunID=(SELECT MAX(ImportRunID) FROM tblMainImportHistory WHERE ImportID=S.ImportID)" &
            " LEFT JOIN tblSecLogins L ON L.LoginID=IFNULL(H.LoginID,S.LoginID) WHERE LENGTH(S.ImportToTmpTable)>0"
        If Not M.Contains("%") Then Sql &= " AND S.Module IN (''" & String.Concat(M.Select(Function(x, k) ",@p" & k)) & ")"
        Return Tbl(Db, "ImportID,Module,ImportDescription,ImportRunID:i,ImportStatus,StartTime:d,EndTime:d,ResultMsg,ImportedBy", Sql & " ORDER BY S.Module, S.ImportDescription", M)
    End Function

    ' Logs a run of an import in tblMainImportHistory (status PENDING) and returns its ImportRunID, or 0 and a message.
    Private Sub ImportBegin(Db As SqliteConnection, a As Object())
        If X(Db, "INSERT INTO tblMainImportHistory (ImportID, ImportDescription, ImportToTmpTable, PostImportEXEC_SP, TmpTblImportID, ImportFileName, ImportParam1, ImportParam2, ImportParam3, ImportStatus, StartTime, ResultMsg, LoginID)" &
                " SELECT ImportID, ImportDescription, ImportToTmpTable, PostImportEXEC_SP, @p2, @p3, @p4, @p5, @p6, 'PENDING', @p7, '', @p0 FROM tblMainImportSetup WHERE ImportID=@p1",
                N(a, 0), S(a, 1), S(a, 2), S(a, 3), S(a, 4), S(a, 5), S(a, 6), NowS()) > 0 Then
            SetOut(a, 7, V(Db, "SELECT last_insert_rowid()")) : SetOut(a, 8, "")
            ' The setup row shows the run in progress (the page's check, the upload's PENDING -> PENDING SVC step that wakes the service).
            X(Db, "UPDATE tblMainImportSetup SET ImportStatus='PENDING', StartTime=@p1, EndTime=NULL, LoginID=@p2 WHERE ImportID=@p0", S(a, 1), NowS(), N(a, 0))
        Else
            SetOut(a, 7, 0L) : SetOut(a, 8, "Import " & S(a, 1) & " not found.")
        End If
    End Sub

    ' Runs the imports waiting for the service (PENDING SVC): the PostImportEXEC_SP, then marks the imported rows of the temp
    ' table (ImportRemarks IMPORTED unless set, ProcessDate) and ends with COMPLETED or ERROR and ResultMsg "…|(temp ids)".
    Private Sub ExecuteImports(Db As SqliteConnection)
        For Each r In Rows(Db, "SELECT 'tblMainImportSetup', ImportID, ImportToTmpTable, PostImportEXEC_SP, TmpTblImportID FROM tblMainImportSetup WHERE ImportStatus='PENDING SVC' AND IFNULL(MultiUpload,0)=0" &
                " UNION ALL SELECT 'tblMainImportHistory', ImportRunID, ImportToTmpTable, PostImportEXEC_SP, TmpTblImportID FROM tblMainImportHistory WHERE ImportStatus='PENDING SVC'")
            Dim Where As String = " WHERE " & If(CStr(r(0)) = "tblMainImportSetup", "ImportID", "ImportRunID") & "=@p0"
            X(Db, "UPDATE " & r(0) & " SET ImportStatus='PROCESSING', StartTime=@p1, EndTime=NULL" & Where, r(1), NowS())
            Dim Ids As String() = Str(r(4)).Split("|"c).Select(Function(x) x.Trim()).Where(Function(x) x.Length > 0 AndAlso x.All(AddressOf Char.IsDigit)).Distinct().ToArray()
            Dim Sts As String = "ERROR", Msg As String
            Try
                Dim Sp As String = Clean(Str(r(3)))
                If Sp.Length > 0 AndAlso Not RunProcedure(Db, Sp, New Object() {}, New List(Of DataTable)) Then Throw New Exception("Could not find stored procedure '" & Sp & "'.")
                If Not Regex.IsMatch(Str(r(2)), "^\w+$") Then Throw New Exception("Invalid import table '" & Str(r(2)) & "'.")
                Dim Cnt As Integer = If(Ids.Length = 0, 0, X(Db, "UPDATE [" & Str(r(2)) & "] SET ImportRemarks=CASE WHEN IFNULL(ImportRemarks,'')='' THEN 'IMPORTED' ELSE ImportRemarks END, ProcessDate=@p0" &
                    " WHERE ProcessDate IS NULL AND ImportID IN (" & String.Join(",", Ids.Select(Function(x, k) "@p" & (k + 1))) & ")", New Object() {NowS()}.Concat(Ids.Select(Function(x) CObj(CLng(x)))).ToArray()))
                Msg = "Imported " & Cnt & " row(s)" : Sts = "COMPLETED"
            Catch ex As Exception
                Msg = ex.Message
            End Try
            X(Db, "UPDATE " & r(0) & " SET ImportStatus=@p1, EndTime=@p2, ResultMsg=@p3" & If(CStr(r(0)) = "tblMainImportSetup", ", TmpTblImportID=''", "") & Where,
              r(1), Sts, NowS(), Msg & If(Ids.Length > 0, "|(" & String.Join(", ", Ids) & ")", ""))
        Next
        ' A multi-upload setup row takes its latest run's status once none of its runs is waiting.
        X(Db, "UPDATE tblMainImportSetup SET ImportStatus=IFNULL((SELECT ImportStatus FROM tblMainImportHistory H WHERE H.ImportID=tblMainImportSetup.ImportID ORDER BY ImportRunID DESC LIMIT 1),''), EndTime=@p0" &
            " WHERE MultiUpload<>0 AND ImportStatus IN ('PENDING','PENDING SVC','PROCESSING') AND NOT EXISTS (SELECT 1 FROM tblMainImportHistory H WHERE H.ImportID=tblMainImportSetup.ImportID AND H.ImportStatus IN ('PENDING','PENDING SVC','PROCESSING'))", NowS())
    End Sub

    Private Sub QueueAsync(Db As SqliteConnection, a As Object())
        Dim g As Guid
        SetOut(a, 4, Guid.TryParse(S(a, 0), g) AndAlso X(Db, "INSERT OR IGNORE INTO tblSvcEventsOnDemand2 (RequestID, RequestorLoginID, RunKey, RunSQL, RunStatus, CreatedDate) VALUES (@p0, @p1, @p2, @p3, 'Queued', @p4)",
            GuidStr(g), N(a, 1), S(a, 2), S(a, 3), NowS()) > 0)
    End Sub

    Private Sub GetAsync(Db As SqliteConnection, a As Object())
        Dim g As Guid, r As Object() = Nothing
        If Guid.TryParse(S(a, 0), g) Then r = Rows(Db, "SELECT RequestorLoginID, RunStatus, CreatedDate, RunDate, RunDateEnd, RetVal, RetMsg FROM tblSvcEventsOnDemand2 WHERE RequestID=@p0", GuidStr(g)).FirstOrDefault()
        SetOut(a, 2, r IsNot Nothing)
        If r Is Nothing Then r = New Object(6) {}
        Dim T As Type() = {GetType(Long), GetType(String), GetType(Date), GetType(Date), GetType(Date), GetType(Long), GetType(String)}
        For k = 0 To 6 : SetOut(a, k + 3, Cv(r(k), T(k))) : Next
    End Sub

    Private Function ObjType(Db As SqliteConnection, Name As String) As Object
        Dim m As Match = Regex.Match(Name.Trim(), "^(?:\[?\w+\]?\.)?\[?(\w+)\]?$")
        If Not m.Success Then Return Nothing
        If Sig(m.Groups(1).Value) IsNot Nothing Then Return "P"
        Dim t As Object = V(Db, "SELECT type FROM sqlite_master WHERE name=@p0 COLLATE NOCASE AND type IN ('table','view')", m.Groups(1).Value)
        Return If(IsNull(t), Nothing, If(CStr(t) = "view", "V", "U"))
    End Function

    ' EXEC text of a procedure: its login parameter (named by LoginParam) becomes {{@@LoginID}}, the others {{Name}} tokens, OUTPUTs NULL.
    Private Function SPExecSQL(Name As String, LoginParam As String) As Object
        Dim p As String() = Sig(Clean(Name))
        If p Is Nothing Then Return Nothing
        Return ("EXEC [dbo].[" & p(0) & "] " & String.Join(", ", p.Skip(1).Select(Function(x) If(x.EndsWith("*"), "NULL",
            If(String.Equals("@" & x, LoginParam, StringComparison.OrdinalIgnoreCase), "{{@@LoginID}}", "{{" & x & "}}"))))).Trim()
    End Function

    Private Function Sig(Name As String) As String()
        Return Sigs.Split("|"c).Select(Function(s) s.Split(" "c)).FirstOrDefault(Function(p) String.Equals(p(0), Name, StringComparison.OrdinalIgnoreCase))
    End Function

    ' --- helpers: arguments, outputs, SQLite commands ---
    Private Function Clean(Name As String) As String
        Dim Nm As String = If(Name, "").Replace("[", "").Replace("]", "").Trim()
        Return If(Nm.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase), Nm.Substring(4), Nm)
    End Function

    Private Function S(a As Object(), i As Integer) As String
        Return If(i < a.Length AndAlso a(i) IsNot Nothing AndAlso Not IsDBNull(a(i)), Convert.ToString(a(i), Inv), "")
    End Function

    Private Function N(a As Object(), i As Integer) As Long
        Dim d As Double
        If i >= a.Length OrElse a(i) Is Nothing OrElse IsDBNull(a(i)) Then Return 0
        If TypeOf a(i) Is Boolean Then Return If(CBool(a(i)), 1, 0)
        If TypeOf a(i) Is String Then Return If(Double.TryParse(CStr(a(i)).Trim(), NumberStyles.Float, Inv, d), CLng(Math.Truncate(d)), 0)
        Return CLng(Math.Truncate(Convert.ToDouble(a(i), Inv)))
    End Function

    Private Sub SetOut(a As Object(), i As Integer, v As Object)
        If i < a.Length Then a(i) = If(IsNull(v), Nothing, v)
    End Sub

    Private Function IsNull(v As Object) As Boolean
        Return v Is Nothing OrElse IsDBNull(v)
    End Function

    Private Function Str(v As Object) As String
        Return If(IsNull(v), "", Convert.ToString(v, Inv))
    End Function

    Private Function NowS() As String
        Return Now.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
    End Function

    Private Function GuidStr(g As Guid) As String
        Return g.ToString("D").ToUpperInvariant()
    End Function

    Private Function Cmd(Db As SqliteConnection, Sql As String, P As Object()) As SqliteCommand
        Dim c As New SqliteCommand(Sql, Db)
        For k = 0 To P.Length - 1 : c.Parameters.AddWithValue("@p" & k, If(P(k), DBNull.Value)) : Next
        Return c
    End Function

    Private Function X(Db As SqliteConnection, Sql As String, ParamArray P As Object()) As Integer
        Using c = Cmd(Db, Sql, P) : Return c.ExecuteNonQuery() : End Using
    End Function

    Private Function V(Db As SqliteConnection, Sql As String, ParamArray P As Object()) As Object
        Using c = Cmd(Db, Sql, P) : Return c.ExecuteScalar() : End Using
    End Function

    Private Function Rows(Db As SqliteConnection, Sql As String, ParamArray P As Object()) As List(Of Object())
        Dim L As New List(Of Object())
        Using c = Cmd(Db, Sql, P), r = c.ExecuteReader()
            While r.Read()
                Dim o(r.FieldCount - 1) As Object : r.GetValues(o) : L.Add(o)
            End While
        End Using
        Return L
    End Function

    ' Result set with typed columns: Cols = "Name[:type]" list, type i Integer, b Boolean, d DateTime, f Double, none String.
    Private Function Tbl(Db As SqliteConnection, Cols As String, Sql As String, ParamArray P As Object()) As DataTable
        Dim T As New DataTable("Table")
        For Each c In Cols.Split(","c)
            Dim nt As String() = c.Split(":"c)
            T.Columns.Add(nt(0), If(nt.Length = 1, GetType(String), If(nt(1) = "i", GetType(Integer), If(nt(1) = "b", GetType(Boolean), If(nt(1) = "d", GetType(DateTime), GetType(Double))))))
        Next
        For Each r In Rows(Db, Sql, P)
            T.Rows.Add(Enumerable.Range(0, T.Columns.Count).Select(Function(k) Cv(r(k), T.Columns(k).DataType)).ToArray())
        Next
        Return T
    End Function

    Private Function Cv(v As Object, t As Type) As Object
        If IsNull(v) Then Return DBNull.Value
        If t Is GetType(String) Then Return Convert.ToString(v, Inv)
        If t Is GetType(DateTime) Then Return If(TypeOf v Is DateTime, v, DateTime.Parse(CStr(v), Inv))
        If t Is GetType(Boolean) Then Return If(TypeOf v Is Boolean, v, Convert.ToDouble(v, Inv) <> 0)
        Return Convert.ChangeType(v, t, Inv)
    End Function
End Module
