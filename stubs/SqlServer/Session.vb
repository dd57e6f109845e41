' Stand-in for Microsoft SQL Server: one client session running T-SQL statements on SQLite.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports SqlServerStandIn.Sql

Public Class Session
    <ThreadStatic> Public Shared Cur As Session
    Public Db As SqliteConnection, Vars As New Dictionary(Of String, Var), RowCount As Long, Ident As Object
    Public NoCount, FmtOnly, InTran, InProc, Returned As Boolean, ErrNum As Integer, ErrMsg As String, Pend As SqlErr
    Public W As TdsOut
    Dim Used As New HashSet(Of String), NeedIS As Boolean
    Shared NullFns As New HashSet(Of String)(Split("LEN DATALENGTH CHARINDEX LEFT RIGHT YEAR MONTH DAY OBJECT_ID DATEADD DATEDIFF DATEPART CONVERT"))

    Public Sub New(file As String)
        Db = New SqliteConnection("Data Source=" & file) : Db.Open()
        Q("PRAGMA busy_timeout=30000")
    End Sub

    Public Function Q(sql As String, ParamArray ps As Object()) As Object
        Using c As New SqliteCommand(sql, Db)
            For i = 0 To ps.Length - 1 : c.Parameters.AddWithValue("@p" & i, ToDb(ps(i))) : Next
            Return FromDb(c.ExecuteScalar())
        End Using
    End Function

    ' ---- entry points ----
    Public Sub Run(text As String, Optional v As Dictionary(Of String, Var) = Nothing)
        Cur = Me
        Dim save = Vars : Vars = If(v, New Dictionary(Of String, Var))
        Try
            Dim L = Lex(text), i = 0
            ExecList(ParseList(L, i, False))
        Finally
            Vars = save : Returned = False
        End Try
    End Sub

    Public Function RunScript(text As String) As List(Of String)
        Cur = Me
        Dim errs As New List(Of String), L = Lex(text), i = 0
        For Each s In ParseList(L, i, False)
            Try
                ExecSt(s)
            Catch ex As Exception
                errs.Add(ErrOf(ex).Message & " in: " & Left(If(s.T Is Nothing, s.K, R(s.T)), 150))
            End Try
        Next
        Return errs
    End Function

    Public Sub Tran(n As Integer)
        ' Nesting is not counted: a second BEGIN while a transaction is open is ignored, and the
        ' first COMMIT ends the whole transaction. SQL Server instead counts nested BEGIN TRAN and
        ' commits only at the outermost COMMIT.
        If n = 1 AndAlso Not InTran Then Q("BEGIN") : InTran = True
        If n > 1 AndAlso InTran Then InTran = False : Q(If(n = 2, "COMMIT", "ROLLBACK"))
    End Sub

    Sub ExecList(l As List(Of St))
        For Each s In l
            If Returned Then Exit For
            ExecSt(s)
        Next
    End Sub

    Sub ExecSt(s As St)
        Pend = Nothing
        Select Case s.K
            Case "BLOCK" : ExecList(s.A)
            Case "TRY"
                Try
                    ExecList(s.A)
                Catch ex As Exception
                    Dim e = ErrOf(ex) : ErrNum = e.Number : ErrMsg = e.Message : RowCount = 0 : ExecList(s.B)
                End Try
            Case "IF"
                If Truth(s.T) Then
                    ExecList(s.A)
                ElseIf s.B IsNot Nothing Then
                    ExecList(s.B)
                End If
            Case "WHILE"
                Dim n = 0
                Do While Not Returned AndAlso Truth(s.T)
                    ExecList(s.A) : n += 1
                    ' SQL Server puts no cap on WHILE iterations. Here a loop that runs more than
                    ' a million times fails with error 50000.
                    If n > 1000000 Then Throw New SqlErr(50000, "WHILE loop limit reached.")
                Loop
            Case "DECLARE" : DoDecl(s.T)
            Case "SET" : DoSet(s.T)
            Case "EXEC", "EXECUTE" : DoExec(s.T)
            Case "BEGINTRAN" : Tran(1)
            Case "COMMIT" : Tran(2)
            Case "ROLLBACK" : Tran(3)
            Case "RETURN" : Returned = True
            ' Unlike SQL Server, PRINT sends no message to the client and USE does not change the
            ' database; both are skipped, like GO.
            Case "PRINT", "GO", "USE"
            Case "RAISERROR"
                Dim a = Split2(s.T(1).Kids)
                ' Only a severity above 10 raises an error. A lower severity, which SQL Server
                ' sends as an informational message, is dropped. Substitution arguments are never
                ' applied to the message text.
                If a.Count < 2 OrElse CLng(Scalar(a(1))) > 10 Then Throw New SqlErr(50000, ToStr(Scalar(a(0))))
            Case "THROW"
                Dim a = Split2(s.T.GetRange(1, s.T.Count - 1))
                Throw New SqlErr(CInt(Scalar(a(0))), ToStr(Scalar(a(1))))
            Case Else : RunSql(s.T)
        End Select
    End Sub

    ' ---- variables ----
    Function GetVar(n As String) As Var
        Dim x As Var = Nothing
        If Not Vars.TryGetValue(n, x) Then Throw New SqlErr(137, "Must declare the scalar variable """ & n & """.")
        Return x
    End Function

    Public Sub SetVar(n As String, v As Object)
        Dim x = GetVar(n) : x.V = Conv(FromDb(v), x.Ty)
    End Sub

    Sub DoDecl(T As List(Of Tk))
        For Each it In Split2(T.GetRange(1, T.Count - 1))
            If it.Count < 2 OrElse it(0).K <> "v"c Then Throw New SqlErr(102, "Incorrect syntax near 'DECLARE'.")
            Dim q = If(KwOf(it(1)) = "AS", 2, 1), e = it.FindIndex(Function(x) x.Op("="))
            ' Table and cursor variables, which SQL Server supports, are rejected here.
            If KwOf(it(q)) = "TABLE" OrElse KwOf(it(q)) = "CURSOR" Then Throw New SqlErr(50000, "Table and cursor variables are not supported.")
            Vars(it(0).T) = New Var(TypeStr(it.GetRange(q, If(e < 0, it.Count, e) - q)), Nothing)
            If e > 0 Then SetVar(it(0).T, Scalar(it.GetRange(e + 1, it.Count - e - 1)))
        Next
    End Sub

    Sub DoSet(T As List(Of Tk))
        If T.Count > 3 AndAlso T(1).K = "v"c Then
            Dim op = T(2).T, ex = T.GetRange(3, T.Count - 3)
            If op = "+=" OrElse op = "-=" Then
                ex = New List(Of Tk) From {T(1), New Tk("o"c, op(0)), Grp(ex)}
            ElseIf op <> "=" Then
                Throw New SqlErr(102, "Incorrect syntax near '" & op & "'.")
            End If
            SetVar(T(1).T, Scalar(ex)) : RowCount = 1
        ElseIf T.Count > 1 Then
            Dim o = KwOf(T(1)), v = KwOf(T.Last) = "ON"
            If o = "NOCOUNT" Then NoCount = v
            If o = "FMTONLY" Then FmtOnly = v
        End If
    End Sub

    Sub DoExec(T As List(Of Tk))
        Dim p = 1, rv As String = Nothing
        If p + 1 < T.Count AndAlso T(p).K = "v"c AndAlso T(p + 1).Op("=") Then rv = T(p).T : p += 2
        If p >= T.Count Then Throw New SqlErr(102, "Incorrect syntax near 'EXEC'.")
        If T(p).K = "g"c Then Run(ToStr(Scalar(T(p).Kids))) : Return
        Dim name = LastName(T(p)), items = If(p + 1 < T.Count, Split2(T.GetRange(p + 1, T.Count - p - 1)), New List(Of List(Of Tk)))
        Dim args(items.Count - 1) As Object, outs(items.Count - 1) As String, pn(items.Count - 1) As String
        For j = 0 To items.Count - 1
            Dim it = items(j)
            If it.Count > 2 AndAlso it(0).K = "v"c AndAlso it(1).Op("=") Then pn(j) = it(0).T : it = it.GetRange(2, it.Count - 2)
            If it.Count > 1 AndAlso (KwOf(it.Last) = "OUTPUT" OrElse KwOf(it.Last) = "OUT") Then it = it.GetRange(0, it.Count - 1) : outs(j) = it(0).T
            If it.Count = 0 Then Throw New SqlErr(102, "Incorrect syntax near ','.")
            If it.Count = 1 AndAlso it(0).K = "v"c AndAlso Not it(0).T.StartsWith("@@") Then
                args(j) = GetVar(it(0).T).V
            ElseIf Not (it.Count = 1 AndAlso KwOf(it(0)) = "DEFAULT") Then
                args(j) = Scalar(it)
            End If
        Next
        If name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Dim vs As New Dictionary(Of String, Var), ds = If(args.Length > 1, Split2(Lex(ToStr(args(1)))), New List(Of List(Of Tk)))
            For Each d In ds
                If d.Count > 1 Then vs(d(0).T) = New Var(TypeStr(d.Skip(1).Where(Function(x) KwOf(x) <> "OUTPUT" AndAlso KwOf(x) <> "OUT").ToList), Nothing)
            Next
            For j = 2 To args.Length - 1
                If pn(j) IsNot Nothing AndAlso vs.ContainsKey(pn(j)) Then vs(pn(j)).V = Conv(args(j), vs(pn(j)).Ty)
            Next
            Run(ToStr(args(0)), vs) : Return
        End If
        Dim res As New List(Of DataTable)
        If Not Procedures.RunProcedure(Db, name, args, res) Then Throw New SqlErr(2812, "Could not find stored procedure '" & name & "'.")
        CheckPend()
        For j = 0 To outs.Length - 1
            If outs(j) IsNot Nothing Then SetVar(outs(j), args(j))
        Next
        For Each dt In res.Where(Function(x) x.Columns.Count > 0)
            If W IsNot Nothing Then W.Result(FromTable(dt))
            Done(&HC1, dt.Rows.Count)
        Next
        RowCount = If(res.Count > 0, res.Last.Rows.Count, 0)
        ' The return-value variable in EXEC @r = proc always gets 0, not the value the procedure
        ' returns as in SQL Server.
        If rv IsNot Nothing Then SetVar(rv, 0L)
    End Sub

    ' ---- running statements ----
    Sub CheckPend()
        If Pend IsNot Nothing Then Dim e = Pend : Pend = Nothing : Throw e
    End Sub

    Sub Done(cmd As Integer, cnt As Long)
        If W IsNot Nothing Then W.Done(If(InProc, &HFF, &HFD), 1 Or If(cnt >= 0 AndAlso Not NoCount, &H10, 0), cmd, Math.Max(cnt, 0))
    End Sub

    Function Scalar(ex As List(Of Tk)) As Object
        Used.Clear()
        Using c = Cmd("SELECT " & Tr(ex))
            Dim v = FromDb(c.ExecuteScalar())
            CheckPend() : Return v
        End Using
    End Function

    Function Truth(cond As List(Of Tk)) As Boolean
        Dim L As New List(Of Tk) From {New Tk("i"c, "CASE"), New Tk("i"c, "WHEN")}
        L.AddRange(cond) : L.AddRange({New Tk("i"c, "THEN"), New Tk("n"c, "1"), New Tk("i"c, "ELSE"), New Tk("n"c, "0"), New Tk("i"c, "END")})
        Return Convert.ToInt64(Scalar(L)) = 1
    End Function

    Function Cmd(sql As String) As SqliteCommand
        If NeedIS Then BuildIS()
        Dim c As New SqliteCommand(sql, Db)
        For Each n In Used
            Dim v As Object = Nothing
            Select Case n
                Case "@@rowcount" : v = RowCount
                Case "@@identity" : v = Ident
                ' @@error is always 0 here, while SQL Server gives the error number of the last
                ' statement. @@trancount is never more than 1.
                Case "@@error" : v = 0L
                Case "@@trancount" : v = If(InTran, 1L, 0L)
                Case Else : If Not n.StartsWith("@@") Then v = GetVar(n).V
            End Select
            c.Parameters.AddWithValue(PName(n), ToDb(v))
        Next
        Return c
    End Function

    Shared Function PName(n As String) As String
        Return If(n.StartsWith("@@"), "@__" & n.Substring(2), n)
    End Function

    Sub RunSql(T0 As List(Of Tk))
        Dim T = New List(Of Tk)(T0), k = KwOf(T(0)), k1 = If(T.Count > 1, KwOf(T(1)), ""), sql As String
        Dim names As List(Of String) = Nothing, hints As List(Of String) = Nothing, asg As List(Of String) = Nothing
        Used.Clear() : NeedIS = False
        Select Case k
            Case "SELECT" : T = PrepSelect(T, names, hints, asg)
            Case "DELETE" : If k1 <> "FROM" Then T.Insert(1, New Tk("i"c, "FROM"))
            Case "INSERT" : If k1 <> "INTO" Then T.Insert(1, New Tk("i"c, "INTO"))
            ' TRUNCATE becomes a plain DELETE, so an identity counter is not reset to its seed as
            ' SQL Server's TRUNCATE TABLE does.
            Case "TRUNCATE" : T = New List(Of Tk) From {New Tk("i"c, "DELETE"), New Tk("i"c, "FROM"), T.Last} : k = "DELETE"
        End Select
        sql = If(k = "CREATE" OrElse k = "ALTER", Ddl(T), Tr(T))
        If sql Is Nothing OrElse (FmtOnly AndAlso k <> "SELECT") Then Return
        Using c = Cmd(sql)
            Dim r = c.ExecuteReader(), n = r.FieldCount
            Try
                If n > 0 Then
                    Dim rs As New RS, decl(n - 1) As String
                    For i = 0 To n - 1
                        rs.N.Add(If(names IsNot Nothing AndAlso i < names.Count AndAlso names(i) IsNot Nothing, names(i), r.GetName(i)))
                        decl(i) = If(hints IsNot Nothing AndAlso i < hints.Count AndAlso hints(i) IsNot Nothing, hints(i), r.GetDataTypeName(i))
                    Next
                    Do While Not FmtOnly AndAlso r.Read()
                        Dim row(n - 1) As Object
                        For i = 0 To n - 1
                            Try
                                row(i) = FromDb(r.GetValue(i))
                            Catch ex As Exception
                                row(i) = r.GetString(i)
                            End Try
                        Next
                        rs.Rows.Add(row)
                    Loop
                    CheckPend()
                    RowCount = rs.Rows.Count
                    If asg IsNot Nothing Then
                        If RowCount > 0 Then
                            For j = 0 To asg.Count - 1 : SetVar(asg(j), rs.Rows.Last()(j)) : Next
                        End If
                    Else
                        Fin(rs, decl)
                        If W IsNot Nothing Then W.Result(rs)
                    End If
                    Done(&HC1, RowCount)
                    Return
                End If
            Finally
                r.Close()
            End Try
            CheckPend()
            RowCount = Math.Max(0, r.RecordsAffected)
        End Using
        Select Case k
            Case "INSERT"
                If RowCount > 0 Then
                    Ident = Nothing
                    Try
                        Ident = Q("SELECT CASE WHEN EXISTS (SELECT 1 FROM sqlite_sequence WHERE name=@p0) THEN last_insert_rowid() END", Bare(LastName(T(2))))
                    Catch ex As SqliteException
                    End Try
                End If
                Done(&HC3, RowCount)
            Case "UPDATE" : Done(&HC5, RowCount)
            Case "DELETE" : Done(&HC4, RowCount)
            Case Else : RowCount = 0 : Done(0, -1)
        End Select
    End Sub

    ' ---- SELECT list: names, type hints, variable assignment ----
    Function PrepSelect(L As List(Of Tk), ByRef names As List(Of String), ByRef hints As List(Of String), ByRef asg As List(Of String)) As List(Of Tk)
        Dim p = 1
        If p < L.Count AndAlso (KwOf(L(p)) = "DISTINCT" OrElse KwOf(L(p)) = "ALL") Then p += 1
        If p < L.Count AndAlso KwOf(L(p)) = "TOP" Then
            p += 2
            If p < L.Count AndAlso KwOf(L(p)) = "PERCENT" Then p += 1
            If p + 1 < L.Count AndAlso KwOf(L(p)) = "WITH" AndAlso KwOf(L(p + 1)) = "TIES" Then p += 2
        End If
        Dim e = p, star = False, o As New List(Of Tk)(L.Take(p))
        Do While e < L.Count AndAlso Not {"FROM", "WHERE", "GROUP", "ORDER", "UNION", "EXCEPT", "INTERSECT", "INTO", "HAVING", "OPTION", "FOR"}.Contains(KwOf(L(e))) : e += 1 : Loop
        names = New List(Of String) : hints = New List(Of String)
        For Each it In Split2(L.GetRange(p, e - p))
            If it.Count = 0 Then Throw New SqlErr(102, "Incorrect syntax near ','.")
            Dim nm As String = Nothing, ex = it, lt = it.Last
            If it.Count > 2 AndAlso it(1).Op("=") AndAlso "vis".Contains(it(0).K) Then
                If it(0).K = "v"c Then
                    If asg Is Nothing Then asg = New List(Of String)
                    asg.Add(it(0).T)
                Else
                    nm = LastName(it(0))
                End If
                ex = it.GetRange(2, it.Count - 2)
            ElseIf it.Count > 2 AndAlso KwOf(it(it.Count - 2)) = "AS" Then
                nm = LastName(lt) : ex = it.GetRange(0, it.Count - 2)
            ElseIf it.Count >= 2 AndAlso (lt.K = "s"c OrElse (lt.K = "i"c AndAlso Not Reserved.Contains(KwOf(lt)) AndAlso KwOf(lt) <> "NULL")) AndAlso
                   ("vsng".Contains(it(it.Count - 2).K) OrElse (it(it.Count - 2).K = "i"c AndAlso (KwOf(it(it.Count - 2)) = "END" OrElse Not Reserved.Contains(KwOf(it(it.Count - 2)))))) Then
                nm = LastName(lt) : ex = it.GetRange(0, it.Count - 1)
            ElseIf ex.Count = 1 AndAlso ex(0).K = "i"c Then
                star = star OrElse ex(0).T.EndsWith("*")
            Else
                star = star OrElse (ex.Count = 1 AndAlso ex(0).Op("*"))
                nm = ""
            End If
            names.Add(nm) : hints.Add(Hint(ex))
            If o.Count > p Then o.Add(New Tk("o"c, ","))
            o.AddRange(ex)
            If Not String.IsNullOrEmpty(nm) Then o.Add(New Tk("i"c, "AS")) : o.Add(New Tk("i"c, "[" & nm & "]"))
        Next
        If star Then names = Nothing : hints = Nothing
        o.AddRange(L.Skip(e))
        Return o
    End Function

    Function Hint(ex As List(Of Tk)) As String
        If ex.Count = 1 AndAlso ex(0).K = "v"c Then
            Dim n = ex(0).T, x As Var = Nothing
            If n = "@@identity" Then Return "numeric(38,0)"
            If n.StartsWith("@@") Then Return "int"
            Return If(Vars.TryGetValue(n, x), x.Ty, Nothing)
        End If
        If ex.Count = 2 AndAlso ex(0).Op("-") Then ex = ex.Skip(1).ToList
        If ex.Count = 1 AndAlso ex(0).K = "n"c Then Return If(ex(0).T.IndexOfAny(".eE".ToCharArray) >= 0, "float", "int")
        If ex.Count = 1 AndAlso ex(0).K = "s"c Then Return "nvarchar"
        Dim th = ex.FindIndex(Function(x) KwOf(x) = "THEN")
        If KwOf(ex(0)) = "CASE" AndAlso th > 0 AndAlso th + 1 < ex.Count AndAlso "ns".Contains(ex(th + 1).K) Then Return Hint(ex.GetRange(th + 1, 1))
        If ex.Count = 2 AndAlso ex(0).K = "i"c AndAlso ex(1).K = "g"c Then
            Dim k = ex(1).Kids
            Select Case Bare(Parts(ex(0).T).Last).ToUpperInvariant
                Case "SCOPE_IDENTITY" : Return "numeric(38,0)"
                Case "GETDATE", "GETUTCDATE", "SYSDATETIME", "DATEADD" : Return "datetime"
                Case "NEWID" : Return "uniqueidentifier"
                Case "LEN", "CHARINDEX", "DATEDIFF", "DATEPART", "COUNT", "YEAR", "MONTH", "DAY" : Return "int"
                Case "CONVERT" : Return TypeStr(Split2(k)(0))
                Case "CAST"
                    Dim p = k.FindLastIndex(Function(x) KwOf(x) = "AS")
                    If p > 0 Then Return TypeStr(k.GetRange(p + 1, k.Count - p - 1))
            End Select
        End If
        Return Nothing
    End Function

    ' ---- translation to SQLite ----
    Public Function Tr(L As List(Of Tk)) As String
        Return R(Rw(L))
    End Function

    Shared Function IsHint(g As Tk) As Boolean
        Return g.K = "g"c AndAlso g.Kids.Count > 0 AndAlso {"NOLOCK", "READUNCOMMITTED", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "NOWAIT", "READPAST", "TABLOCK", "TABLOCKX", "XLOCK", "PAGLOCK", "READCOMMITTED", "SERIALIZABLE", "INDEX"}.Contains(KwOf(g.Kids(0)))
    End Function

    Function VarTk(n As String) As Tk
        Used.Add(n) : Return New Tk("v"c, PName(n))
    End Function

    Function Ren(t As Tk) As Tk
        Dim ps = Parts(t.T)
        If ps.Count = 2 AndAlso Bare(ps(0)).ToUpperInvariant = "INFORMATION_SCHEMA" Then NeedIS = True : Return New Tk("i"c, "sqlsrv_is_" & Bare(ps(1)).ToLowerInvariant)
        If ps.Count >= 2 AndAlso Bare(ps(ps.Count - 2)).ToLowerInvariant = "dbo" Then ps = New List(Of String) From {ps.Last}
        Return New Tk("i"c, String.Join(".", ps.Select(Function(x) If(x.StartsWith("#"), "[" & x & "]", x))))
    End Function

    Function Call2(n As String, args As List(Of Tk)) As List(Of Tk)
        Dim g As New List(Of Tk) From {New Tk("s"c, n)}
        If args.Count > 0 Then g.Add(New Tk("o"c, ",")) : g.AddRange(args)
        Return New List(Of Tk) From {New Tk("i"c, "sqlsrv"), Grp(g)}
    End Function

    Function Rw(L As List(Of Tk)) As List(Of Tk)
        Dim o As New List(Of Tk), i = 0
        Do While i < L.Count
            Dim t = L(i), nx = If(i + 1 < L.Count, L(i + 1), Nothing), k = KwOf(t), pk = If(o.Count > 0, KwOf(o.Last), "")
            If t.K = "g"c Then
                If Not IsHint(t) Then o.Add(Grp(Rw(t.Kids)))
            ElseIf k = "WITH" AndAlso nx IsNot Nothing AndAlso IsHint(nx) Then
                i += 1
            ElseIf t.K = "v"c Then
                o.Add(VarTk(t.T))
            ElseIf t.K = "i"c AndAlso nx IsNot Nothing AndAlso nx.K = "g"c AndAlso Not IsHint(nx) AndAlso (Not Reserved.Contains(k) OrElse k = "LEFT" OrElse k = "RIGHT") AndAlso Not {"INTO", "TABLE", "ON", "REFERENCES", "VIEW", "INDEX", "KEY"}.Contains(pk) Then
                o.AddRange(Fn(t, Rw(nx.Kids))) : i += 1
            ElseIf t.K = "i"c Then
                o.Add(Ren(t))
            Else
                o.Add(t)
            End If
            i += 1
        Loop
        Return Plus(Limits(o))
    End Function

    Function Fn(t As Tk, args As List(Of Tk)) As List(Of Tk)
        Dim ps = Parts(t.T), U = Bare(ps.Last).ToUpperInvariant
        If ps.Count > 1 Then Return Call2(Bare(ps.Last), args)
        Select Case U
            Case "ISNULL" : Return New List(Of Tk) From {New Tk("i"c, "IFNULL"), Grp(args)}
            Case "SCOPE_IDENTITY" : Return New List(Of Tk) From {VarTk("@@identity")}
            Case "COUNT_BIG" : Return New List(Of Tk) From {New Tk("i"c, "COUNT"), Grp(args)}
            Case "GETDATE", "GETUTCDATE", "SYSDATETIME", "NEWID", "LEN", "CHARINDEX", "LEFT", "RIGHT", "YEAR", "MONTH", "DAY", "DATALENGTH", "OBJECT_ID", "ERROR_MESSAGE", "ERROR_NUMBER"
                Return Call2(U, args)
            Case "DATEADD", "DATEDIFF", "DATEPART"
                If args.Count > 0 AndAlso args(0).K = "i"c Then args(0) = New Tk("s"c, args(0).T)
                Return Call2(U, args)
            Case "CONVERT"
                Dim a = Split2(args) : a(0) = New List(Of Tk) From {New Tk("s"c, TypeStr(a(0)))}
                Return Call2(U, Join2(a))
            Case "CAST"
                Dim p = args.FindLastIndex(Function(x) KwOf(x) = "AS")
                If p < 1 Then Throw New SqlErr(102, "Incorrect syntax near 'CAST'.")
                Return Call2("CONVERT", Join2({New List(Of Tk) From {New Tk("s"c, TypeStr(args.Skip(p + 1).ToList))}, args.GetRange(0, p)}))
        End Select
        Return New List(Of Tk) From {Ren(t), Grp(args)}
    End Function

    Function Limits(o As List(Of Tk)) As List(Of Tk)
        Dim i = o.FindIndex(Function(x) KwOf(x) = "TOP")
        Do While i > 0 AndAlso i + 1 < o.Count
            Dim j = i - 1, arg = o(i + 1), n = 2, pct = False
            If KwOf(o(j)) = "DISTINCT" OrElse KwOf(o(j)) = "ALL" Then j -= 1
            If i + 2 < o.Count AndAlso KwOf(o(i + 2)) = "PERCENT" Then n += 1 : pct = True
            If i + n + 1 < o.Count AndAlso KwOf(o(i + n)) = "WITH" AndAlso KwOf(o(i + n + 1)) = "TIES" Then n += 2
            o.RemoveRange(i, n)
            If j >= 0 AndAlso KwOf(o(j)) = "SELECT" AndAlso Not pct Then
                Dim e = o.FindIndex(i, Function(x) {"UNION", "EXCEPT", "INTERSECT"}.Contains(KwOf(x)))
                o.InsertRange(If(e < 0, o.Count, e), {New Tk("i"c, "LIMIT"), arg})
            End If
            i = o.FindIndex(Function(x) KwOf(x) = "TOP")
        Loop
        i = o.FindIndex(Function(x) KwOf(x) = "OFFSET")
        If i > 0 AndAlso i + 2 < o.Count AndAlso (KwOf(o(i + 2)) = "ROWS" OrElse KwOf(o(i + 2)) = "ROW") Then
            Dim x = o(i + 1), y As New Tk("n"c, "-1"), n = 3
            If i + 7 < o.Count AndAlso KwOf(o(i + 3)) = "FETCH" Then y = o(i + 5) : n = 8
            o.RemoveRange(i, n) : o.InsertRange(i, {New Tk("i"c, "LIMIT"), y, New Tk("i"c, "OFFSET"), x})
        End If
        Return o
    End Function

    ' + and - go through sqlsrv('+', a, b) so text concatenation, numbers and datetime + days all work
    Function Plus(L As List(Of Tk)) As List(Of Tk)
        If Not L.Any(Function(x) x.Op("+") OrElse x.Op("-")) Then Return L
        Dim o As New List(Of Tk), i = 0
        Do While i < L.Count
            Dim j = Term(L, i)
            If j = i Then o.Add(L(i)) : i += 1 : Continue Do
            Dim acc = L.GetRange(i, j - i)
            Do While j < L.Count AndAlso (L(j).Op("+") OrElse L(j).Op("-"))
                Dim k = Term(L, j + 1)
                If k = j + 1 Then Exit Do
                acc = Call2(L(j).T, Join2({acc, L.GetRange(j + 1, k - j - 1)}))
                j = k
            Loop
            o.AddRange(acc) : i = j
        Loop
        Return o
    End Function

    Shared Function Term(L As List(Of Tk), p As Integer) As Integer
        Dim q = Un(L, p)
        Do While q > p AndAlso q < L.Count AndAlso L(q).K = "o"c AndAlso {"*", "/", "%", "||", "&", "|", "^"}.Contains(L(q).T)
            Dim r = Un(L, q + 1)
            If r = q + 1 Then Exit Do
            q = r
        Loop
        Return q
    End Function

    Shared Function Un(L As List(Of Tk), p As Integer) As Integer
        If p >= L.Count Then Return p
        Dim t = L(p)
        If t.K = "o"c Then
            If t.T <> "-" AndAlso t.T <> "+" AndAlso t.T <> "~" Then Return p
            Dim q = Un(L, p + 1) : Return If(q = p + 1, p, q)
        End If
        If t.K = "i"c AndAlso Reserved.Contains(KwOf(t)) Then Return p
        If t.K = "i"c AndAlso p + 1 < L.Count AndAlso L(p + 1).K = "g"c Then Return p + 2
        Return p + 1
    End Function

    ' ---- DDL ----
    Function Ddl(T As List(Of Tk)) As String
        Dim k0 = KwOf(T(0)), k1 = KwOf(T(1)), ui = If(k1 = "UNIQUE", 2, 1)
        If k1 = "TABLE" AndAlso k0 = "CREATE" Then Return CreateTable(T)
        If k1 = "TABLE" AndAlso T.Count > 4 AndAlso KwOf(T(3)) = "ADD" Then
            ' ALTER TABLE ... ADD CONSTRAINT is accepted but does nothing, so the constraint is
            ' not enforced, unlike in SQL Server.
            If KwOf(T(4)) = "CONSTRAINT" Then Return Nothing
            Return String.Join("; ", Split2(T.Skip(4).ToList).Select(Function(d) "ALTER TABLE " & Ren(T(2)).T & " ADD COLUMN " & ColDef(d, Nothing)))
        End If
        If KwOf(T(ui)) = "CLUSTERED" OrElse KwOf(T(ui)) = "NONCLUSTERED" Then ui += 1
        If k0 = "CREATE" AndAlso KwOf(T(ui)) = "INDEX" AndAlso T.Count > ui + 4 Then
            Dim tn = Ren(T(ui + 3)).T
            Return "CREATE " & If(k1 = "UNIQUE", "UNIQUE ", "") & "INDEX IF NOT EXISTS [" & Bare(Parts(tn).Last) & "_" & LastName(T(ui + 1)) & "] ON " & tn & " " & R({T(ui + 4)}.ToList)
        End If
        If k0 = "CREATE" AndAlso k1 = "VIEW" Then
            Dim a = T.FindIndex(Function(x) KwOf(x) = "AS"), S = T.Skip(a + 1).ToList
            If KwOf(S(0)) = "SELECT" Then S = PrepSelect(S, Nothing, Nothing, Nothing)
            Return "CREATE VIEW " & Ren(T(2)).T & " AS " & Tr(S)
        End If
        Throw New SqlErr(50000, "Statement not supported by the stand-in: " & R(T.Take(4).ToList))
    End Function

    Function CreateTable(T As List(Of Tk)) As String
        If T.Count < 4 OrElse T(3).K <> "g"c Then Throw New SqlErr(102, "Incorrect syntax near 'TABLE'.")
        Dim defs = Split2(T(3).Kids), cols As New List(Of String), idc As String = Nothing
        For Each d In defs
            If d.Count > 1 AndAlso d.Any(Function(x) KwOf(x) = "IDENTITY") Then idc = LastName(d(0))
        Next
        For Each d In defs
            If d.Count = 0 Then Continue For
            Dim k = KwOf(d(0))
            If k = "CONSTRAINT" AndAlso d.Count > 2 Then k = KwOf(d(2))
            If k = "PRIMARY" OrElse k = "UNIQUE" Then
                Dim cs = Split2(d.First(Function(x) x.K = "g"c).Kids).Select(Function(c) LastName(c(0))).ToList
                If idc IsNot Nothing AndAlso cs.Count = 1 AndAlso cs(0).Equals(idc, StringComparison.OrdinalIgnoreCase) Then Continue For
                cols.Add(If(k = "PRIMARY" AndAlso idc Is Nothing, "PRIMARY KEY (", "UNIQUE (") & String.Join(", ", cs.Select(Function(c) "[" & c & "]")) & ")")
            ElseIf k <> "FOREIGN" AndAlso k <> "CHECK" AndAlso k <> "INDEX" AndAlso k <> "CONSTRAINT" Then
                cols.Add(ColDef(d, idc))
            End If
        Next
        Return "CREATE TABLE " & Ren(T(2)).T & " (" & String.Join(", ", cols) & ")"
    End Function

    Function ColDef(d As List(Of Tk), idc As String) As String
        Dim cn = LastName(d(0)), p = 2, ty As New List(Of Tk)
        If d.Count < 2 OrElse KwOf(d(1)) = "AS" Then Return "[" & cn & "]"
        ty.Add(d(1))
        If p < d.Count AndAlso d(p).K = "g"c Then ty.Add(d(p)) : p += 1
        Dim tys = TypeStr(ty), b = BaseT(tys)
        If cn.Equals(idc, StringComparison.OrdinalIgnoreCase) Then Return "[" & cn & "] INTEGER PRIMARY KEY AUTOINCREMENT"
        Dim sb As New StringBuilder("[" & cn & "] " & tys.Replace("(max)", "(-1)"))
        If IsChr(b) OrElse b = "uniqueidentifier" Then sb.Append(" COLLATE NOCASE")
        Do While p < d.Count
            Select Case KwOf(d(p))
                Case "NOT" : sb.Append(" NOT NULL") : p += 1
                Case "PRIMARY" : sb.Append(" PRIMARY KEY") : p += 1
                Case "UNIQUE" : sb.Append(" UNIQUE")
                Case "CONSTRAINT", "COLLATE" : p += 1
                Case "DEFAULT"
                    Dim q = p + 1, e = q + 1
                    If q < d.Count AndAlso (d(q).Op("-") OrElse (d(q).K = "i"c AndAlso e < d.Count AndAlso d(e).K = "g"c)) Then e += 1
                    Dim dv = d.GetRange(q, Math.Min(e, d.Count) - q), u = R(dv).ToUpperInvariant
                    sb.Append(" DEFAULT (").Append(If(u.Contains("GETDATE") OrElse u.Contains("SYSDATETIME"), "strftime('%Y-%m-%d %H:%M:%f','now','localtime')",
                        If(u.Contains("GETUTCDATE"), "strftime('%Y-%m-%d %H:%M:%f','now')",
                        If(u.Contains("NEWID"), "hex(randomblob(4))||'-'||hex(randomblob(2))||'-'||hex(randomblob(2))||'-'||hex(randomblob(2))||'-'||hex(randomblob(6))", Tr(dv))))).Append(")")
                    p = e - 1
            End Select
            p += 1
        Loop
        Return sb.ToString
    End Function

    Sub BuildIS()
        NeedIS = False
        Q("DROP TABLE IF EXISTS temp.sqlsrv_is_columns")
        Q("DROP TABLE IF EXISTS temp.sqlsrv_is_tables")
        Q("CREATE TEMP TABLE sqlsrv_is_tables(TABLE_CATALOG nvarchar(128), TABLE_SCHEMA nvarchar(128) COLLATE NOCASE, TABLE_NAME nvarchar(128) COLLATE NOCASE, TABLE_TYPE varchar(10))")
        Q("CREATE TEMP TABLE sqlsrv_is_columns(TABLE_CATALOG nvarchar(128), TABLE_SCHEMA nvarchar(128) COLLATE NOCASE, TABLE_NAME nvarchar(128) COLLATE NOCASE, COLUMN_NAME nvarchar(128) COLLATE NOCASE, ORDINAL_POSITION int, COLUMN_DEFAULT nvarchar(4000), IS_NULLABLE varchar(3), DATA_TYPE nvarchar(128) COLLATE NOCASE, CHARACTER_MAXIMUM_LENGTH int, NUMERIC_PRECISION tinyint, NUMERIC_SCALE int)")
        Dim tabs As New List(Of String())
        Using c As New SqliteCommand("SELECT name, type FROM main.sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sqlite%'", Db), r = c.ExecuteReader()
            While r.Read : tabs.Add({r.GetString(0), r.GetString(1)}) : End While
        End Using
        For Each t In tabs
            Q("INSERT INTO sqlsrv_is_tables VALUES('SyveVex','dbo',@p0,@p1)", t(0), If(t(1) = "table", "BASE TABLE", "VIEW"))
            Dim cols As New List(Of Object())
            Using c As New SqliteCommand("PRAGMA table_info([" & t(0) & "])", Db), r = c.ExecuteReader()
                While r.Read : cols.Add({r.GetValue(1), ToStr(r.GetValue(2)), r.GetValue(3), r.GetValue(4)}) : End While
            End Using
            For c = 0 To cols.Count - 1
                Dim ty = CStr(cols(c)(1)), b = BaseT(ty), m = Regex.Match(ty, "\(\s*(-?\w+)"), len As Object = Nothing
                If b = "integer" OrElse b = "" Then b = "int"
                If IsChr(b) Then len = If(Not m.Success, If(b.EndsWith("text"), 1073741823L, 1L), If(m.Groups(1).Value.ToLowerInvariant = "max", -1L, CLng(Val(m.Groups(1).Value))))
                ' NUMERIC_PRECISION and NUMERIC_SCALE are always NULL and TABLE_SCHEMA is always
                ' dbo. SQL Server fills precision and scale for numeric columns.
                Q("INSERT INTO sqlsrv_is_columns VALUES('SyveVex','dbo',@p0,@p1,@p2,@p3,@p4,@p5,@p6,NULL,NULL)", t(0), cols(c)(0), c + 1, FromDb(cols(c)(3)), If(Convert.ToInt64(cols(c)(2)) = 0, "YES", "NO"), b, len)
            Next
        Next
    End Sub

    ' ---- built-in functions SQLite lacks, and the database's own functions ----
    Public Function Builtin(n As String, a As Object()) As Object
        If NullFns.Contains(n) AndAlso a.Skip(If(n.StartsWith("DATE") OrElse n = "CONVERT", 1, 0)).Any(Function(x) x Is Nothing) Then Return Nothing
        Dim s = Function(i As Integer) ToStr(a(i)), l = Function(i As Integer) CLng(Math.Truncate(Convert.ToDouble(a(i), Inv)))
        Select Case n
            Case "+", "-" : Return Arith(n, a(0), a(1))
            Case "GETDATE", "SYSDATETIME" : Return Now
            Case "GETUTCDATE" : Return Date.UtcNow
            Case "NEWID" : Return Guid.NewGuid.ToString.ToUpperInvariant
            ' ERROR_MESSAGE and ERROR_NUMBER keep returning the last caught error after its CATCH
            ' block has ended, while SQL Server returns NULL outside a CATCH block.
            Case "ERROR_MESSAGE" : Return ErrMsg
            Case "ERROR_NUMBER" : Return CLng(ErrNum)
            Case "LEN" : Return CLng(s(0).TrimEnd(" "c).Length)
            ' DATALENGTH counts two bytes per character for any text. SQL Server does that only
            ' for nvarchar, and counts one byte per character for varchar.
            Case "DATALENGTH" : Return CLng(If(TypeOf a(0) Is Byte(), CType(a(0), Byte()).Length, s(0).Length * 2))
            Case "CHARINDEX"
                If s(0).Length = 0 Then Return 0L
                Return CLng(s(1).IndexOf(s(0), CInt(Math.Max(0, Math.Min(s(1).Length, If(a.Length > 2, l(2) - 1, 0)))), StringComparison.OrdinalIgnoreCase) + 1)
            Case "LEFT" : Return s(0).Substring(0, CInt(Math.Max(0, Math.Min(l(1), s(0).Length))))
            Case "RIGHT" : Return s(0).Substring(s(0).Length - CInt(Math.Max(0, Math.Min(l(1), s(0).Length))))
            Case "YEAR" : Return CLng(ToDate(a(0)).Year)
            Case "MONTH" : Return CLng(ToDate(a(0)).Month)
            Case "DAY" : Return CLng(ToDate(a(0)).Day)
            Case "OBJECT_ID" : Return Q("SELECT rowid FROM sqlite_master WHERE name=@p0 AND type IN ('table','view')", Bare(Parts(s(0)).Last))
            Case "DATEADD"
                Dim d = ToDate(a(2)), k = l(1)
                Select Case Unit(s(0))
                    Case "y" : Return d.AddYears(CInt(k))
                    Case "q" : Return d.AddMonths(CInt(k) * 3)
                    Case "m" : Return d.AddMonths(CInt(k))
                    Case "w" : Return d.AddDays(k * 7)
                    Case "h" : Return d.AddHours(k)
                    Case "n" : Return d.AddMinutes(k)
                    Case "s" : Return d.AddSeconds(k)
                    Case "ms" : Return d.AddMilliseconds(k)
                    Case Else : Return d.AddDays(k)
                End Select
            Case "DATEDIFF"
                Dim x = ToDate(a(1)), y = ToDate(a(2))
                Select Case Unit(s(0))
                    Case "y" : Return CLng(y.Year - x.Year)
                    Case "q" : Return CLng((y.Year * 4 + (y.Month - 1) \ 3) - (x.Year * 4 + (x.Month - 1) \ 3))
                    Case "m" : Return CLng((y.Year * 12 + y.Month) - (x.Year * 12 + x.Month))
                    Case "w" : Return CLng(Math.Floor((y.Date - #1/7/1900#).TotalDays / 7) - Math.Floor((x.Date - #1/7/1900#).TotalDays / 7))
                    Case "h" : Return y.Ticks \ TimeSpan.TicksPerHour - x.Ticks \ TimeSpan.TicksPerHour
                    Case "n" : Return y.Ticks \ TimeSpan.TicksPerMinute - x.Ticks \ TimeSpan.TicksPerMinute
                    Case "s" : Return y.Ticks \ TimeSpan.TicksPerSecond - x.Ticks \ TimeSpan.TicksPerSecond
                    Case "ms" : Return y.Ticks \ TimeSpan.TicksPerMillisecond - x.Ticks \ TimeSpan.TicksPerMillisecond
                    Case Else : Return CLng((y.Date - x.Date).TotalDays)
                End Select
            Case "DATEPART"
                Dim d = ToDate(a(1)), u = Unit(s(0))
                Return CLng(Choose(Array.IndexOf({"y", "q", "m", "dy", "d", "w", "dw", "h", "n", "s", "ms"}, u) + 1, d.Year, (d.Month - 1) \ 3 + 1, d.Month, d.DayOfYear, d.Day,
                                       (d.DayOfYear + CInt(New Date(d.Year, 1, 1).DayOfWeek) - 1) \ 7 + 1, CInt(d.DayOfWeek) + 1, d.Hour, d.Minute, d.Second, d.Millisecond))
            Case "CONVERT"
                Dim v = a(1), d As Date
                If a.Length > 2 AndAlso a(2) IsNot Nothing AndAlso IsChr(BaseT(s(0))) AndAlso (TypeOf v Is Date OrElse Regex.IsMatch(ToStr(v), "^\d{4}-\d\d-\d\d")) AndAlso TryDate(v, d) Then
                    Dim f = Choose(Array.IndexOf({101L, 103L, 108L, 112L, 120L, 23L, 126L}, l(2)) + 1, "MM/dd/yyyy", "dd/MM/yyyy", "HH:mm:ss", "yyyyMMdd", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.fff")
                    v = d.ToString(If(f, DF), Inv)
                End If
                Return Conv(v, s(0))
        End Select
        Dim res As Object = Nothing
        If Procedures.RunFunction(Db, n, a, res) Then Return FromDb(res)
        Throw New SqlErr(4121, "Cannot find either column ""dbo"" or the user-defined function or aggregate ""dbo." & n & """, or the name is ambiguous.")
    End Function

    Shared Function Unit(u As String) As String
        Select Case u.ToLowerInvariant
            Case "year", "yy", "yyyy" : Return "y"
            Case "quarter", "qq", "q" : Return "q"
            Case "month", "mm", "m" : Return "m"
            Case "dayofyear", "dy", "y" : Return "dy"
            Case "day", "dd", "d" : Return "d"
            Case "week", "wk", "ww" : Return "w"
            Case "weekday", "dw", "w" : Return "dw"
            Case "hour", "hh" : Return "h"
            Case "minute", "mi", "n" : Return "n"
            Case "second", "ss", "s" : Return "s"
            Case "millisecond", "ms" : Return "ms"
        End Select
        Throw New SqlErr(155, "'" & u & "' is not a recognized datepart option.")
    End Function

    Shared Function NumV(v As Object) As Object
        If TypeOf v Is Long OrElse TypeOf v Is Double Then Return v
        Dim l As Long, d As Double
        If TypeOf v Is String Then
            If Long.TryParse(CStr(v).Trim, NumberStyles.AllowLeadingSign, Inv, l) Then Return l
            If Double.TryParse(CStr(v).Trim, NumberStyles.Float, Inv, d) Then Return d
        End If
        Return Nothing
    End Function

    Shared Function Arith(op As String, x As Object, y As Object) As Object
        If x Is Nothing OrElse y Is Nothing Then Return Nothing
        Dim xs = TypeOf x Is String, ys = TypeOf y Is String, sg = If(op = "+", 1, -1)
        Dim xd = xs AndAlso Regex.IsMatch(CStr(x), "^\d{4}-\d\d-\d\d( |T|$)"), yd = ys AndAlso Regex.IsMatch(CStr(y), "^\d{4}-\d\d-\d\d( |T|$)")
        If xs AndAlso ys AndAlso op = "+" Then Return CStr(x) & CStr(y)
        If xd AndAlso yd Then Return #1/1/1900#.Add(ToDate(x) - ToDate(y))
        If xd AndAlso NumV(y) IsNot Nothing Then Return ToDate(x).AddDays(sg * Convert.ToDouble(NumV(y)))
        If yd AndAlso op = "+" AndAlso NumV(x) IsNot Nothing Then Return ToDate(y).AddDays(Convert.ToDouble(NumV(x)))
        Dim a = NumV(x), b = NumV(y)
        If a IsNot Nothing AndAlso b IsNot Nothing Then
            If TypeOf a Is Long AndAlso TypeOf b Is Long Then Return CLng(a) + sg * CLng(b)
            Return Convert.ToDouble(a) + sg * Convert.ToDouble(b)
        End If
        ' A non-numeric string added to a number is concatenated here, for example 'abc' + 5 gives
        ' 'abc5', whereas SQL Server fails converting 'abc' to a number.
        If op = "+" Then Return ToStr(x) & ToStr(y)
        Throw New SqlErr(245, "Conversion failed when converting the value '" & ToStr(If(a Is Nothing, x, y)) & "' to a number.")
    End Function
End Class
