Imports System.Data.SqlClient
Imports System.Globalization

Partial Module modData

#Region "   SQLQuotes overloads   "
  Friend Function SQLQuotes(ByVal str As String) As String
    Return SQLQuotes(str, DBType.DBStringN)
  End Function

  ' For modPageHelper's wrappers, which take Object under Option Strict On.
  Friend Function SQLQuotes(ByVal Data As Object, ByVal dbtyp As DBType) As String
    ' CStr passes Nothing through, but a DBNull value throws InvalidCastException here.
    Return SQLQuotes(CStr(Data), dbtyp)
  End Function

  Friend Function GetStandardDateFmtForSQL(ByVal D As Date) As String
    ' Invariant culture keeps the text the same under any server culture; fractions of a second
    ' and any time zone are dropped.
    Return D.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
  End Function
#End Region

#Region "   ExecSQL*   "
  ' NoErrLog: a failing statement is not logged (callers that probe optional objects).
  Private Function _Run(Of T)(ByVal CnnStr As String, ByVal SQL As String, ByVal TimeoutSecs As Integer, ByVal NoErrLog As Boolean, _
      ByRef ErrMsg As String, ByVal FnName As String, ByVal Work As Func(Of SqlCommand, T), ByVal OnErr As T) As T
    ' Every failure, whether opening, executing or inside Work, ends here: ErrMsg gets the message
    ' and OnErr is returned, while Using closes the connection either way.
    Try
      Using cn As New SqlConnection(CnnStr), cmd As New SqlCommand(SQL, cn)
        ' A negative timeout becomes 0, which SqlCommand takes as no time limit.
        cmd.CommandTimeout = Math.Max(TimeoutSecs, 0)
        cn.Open()
        Return Work(cmd)
      End Using
    Catch ex As Exception
      ' ErrMsg is written only on failure; on success it keeps whatever the caller passed in.
      ErrMsg = ex.Message
      If Not NoErrLog Then ModuleLog("modData." & FnName & " Err: " & ex.Message & " SQL: " & SQL, modLogging.SeverityLvl.ErrorNotify)
      Return OnErr
    End Try
  End Function

  Private Function _Fill(ByVal CnnStr As String, ByVal SQL As String, ByRef DS As DataSet, ByVal TimeoutSecs As Integer, _
      ByVal NoErrLog As Boolean, ByRef ErrMsg As String, ByVal FnName As String) As Integer
    ' When the caller passes a DataSet, its results are filled into that same object; otherwise a
    ' new one is made.
    Dim res As DataSet = If(DS, New DataSet)
    Dim n As Integer = _Run(CnnStr, SQL, TimeoutSecs, NoErrLog, ErrMsg, FnName, _
      Function(cmd)
        Using da As New SqlDataAdapter(cmd)
          da.Fill(res)
        End Using
        ' Only the first result set's rows are counted, even when the batch returns several; -1,
        ' from OnErr, marks failure.
        Return If(res.Tables.Count > 0, res.Tables(0).Rows.Count, 0)
      End Function, -1)
    ' A caller that passed Nothing still has Nothing after a failure, since res is handed back
    ' only for a count of 0 or more.
    If n >= 0 Then DS = res
    Return n
  End Function

  ' The first result set, unnamed and in no DataSet, given to DT only when it has rows.
  Private Function _FillDT(ByVal CnnStr As String, ByVal SQL As String, ByRef DT As DataTable, ByVal TimeoutSecs As Integer, _
      ByVal NoErrLog As Boolean, ByRef ErrMsg As String, ByVal FnName As String) As Integer
    Dim DS As DataSet = Nothing
    Dim n As Integer = _Fill(CnnStr, SQL, DS, TimeoutSecs, NoErrLog, ErrMsg, FnName)
    ' The table is removed from its DataSet so it can be added to another one; with 0 rows or on
    ' failure DT keeps its prior value.
    If n > 0 Then DT = DS.Tables(0) : DS.Tables.Remove(DT) : DT.TableName = ""
    Return n
  End Function

  Friend Function ExecSQLDR(ByVal SQL As String, ByRef DT As DataTable, Optional ByVal TimeoutSecs As Integer = 240, _
      Optional ByVal NoErrLog As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
    Return _FillDT(ConnStr, SQL, DT, TimeoutSecs, NoErrLog, ErrMsg, "ExecSQLDR")
  End Function

  Friend Function ExecSQLDR(ByVal SQL As String, ByRef DS As DataSet, Optional ByVal TimeoutSecs As Integer = 240, _
      Optional ByVal NoErrLog As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
    Return _Fill(ConnStr, SQL, DS, TimeoutSecs, NoErrLog, ErrMsg, "ExecSQLDR")
  End Function

  ''' <summary>
  ''' The only ExecSQL form here that takes its connection string from the caller.
  ''' </summary>
  Friend Function ExecSQLDRCustom(ByVal SQL As String, ByRef DT As DataTable, ByVal ConnectionString As String, _
      Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal NoErrLog As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
    Return _FillDT(ConnectionString, SQL, DT, TimeoutSecs, NoErrLog, ErrMsg, "ExecSQLDRCustom")
  End Function

  Friend Function ExecSQLDRSvc(ByVal SQL As String, ByRef DT As DataTable, Optional ByVal TimeoutSecs As Integer = 240, _
      Optional ByVal NoErrLog As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
    ' The Svc forms run on the same ConnStr: this one differs only in the name it logs, and the
    ' Scalar and NonQuery Svc forms log under the plain names.
    Return _FillDT(ConnStr, SQL, DT, TimeoutSecs, NoErrLog, ErrMsg, "ExecSQLDRSvc")
  End Function

  Friend Function ExecSQLScalar(ByVal SQL As String, Optional ByVal TimeoutSecs As Integer = 240, _
      Optional ByVal NoErrLog As Boolean = False, Optional ByRef ErrMsg As String = "") As Object
    Return _Run(Of Object)(ConnStr, SQL, TimeoutSecs, NoErrLog, ErrMsg, "ExecSQLScalar", _
      Function(cmd)
        ' A NULL value and an empty result both come back as Nothing, the same as a failure, so
        ' only ErrMsg tells them apart.
        Dim v As Object = cmd.ExecuteScalar()
        Return If(IsDBNull(v), Nothing, v)
      End Function, Nothing)
  End Function

  Friend Function ExecSQLScalarSvc(ByVal SQL As String, Optional ByVal TimeoutSecs As Integer = 240, _
      Optional ByVal NoErrLog As Boolean = False, Optional ByRef ErrMsg As String = "") As Object
    Return ExecSQLScalar(SQL, TimeoutSecs, NoErrLog, ErrMsg)
  End Function

  Friend Function ExecSQLNonQuery(ByVal SQL As String, Optional ByVal TimeoutSecs As Integer = 240, _
      Optional ByVal NoErrLog As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
    ' ExecuteNonQuery also returns -1 for statements that report no row count, so -1 here does not
    ' on its own mean failure.
    Return _Run(ConnStr, SQL, TimeoutSecs, NoErrLog, ErrMsg, "ExecSQLNonQuery", Function(cmd) cmd.ExecuteNonQuery(), -1)
  End Function

  Friend Function ExecSQLNonQuerySvc(ByVal SQL As String, Optional ByVal TimeoutSecs As Integer = 240, _
      Optional ByVal NoErrLog As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
    Return ExecSQLNonQuery(SQL, TimeoutSecs, NoErrLog, ErrMsg)
  End Function

  Friend Function ExecSQLGetMaxID() As DataTable
    Dim DT As New DataTable("tblMaxID")
    ' On failure or with no row the empty tblMaxID table comes back; otherwise the filled table,
    ' whose name _FillDT cleared.
    ExecSQLDR("SELECT SCOPE_IDENTITY() AS MaxID", DT)
    Return DT
  End Function
#End Region

#Region "   NZ helpers   "
  ''' <summary>
  ''' Nothing and DBNull give the default, and so does any conversion that throws, e.g. NZInt("abc",
  ''' 5) returns 5.
  ''' </summary>
  Private Function _NZ(Of T)(ByVal Value As Object, ByVal DefaultValue As T, ByVal Conv As Func(Of Object, T)) As T
    If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
    Try
      Return Conv(Value)
    Catch
      Return DefaultValue
    End Try
  End Function

  Friend Function NZStr(ByVal Value As Object, Optional ByVal DefaultValue As String = "") As String
    Return _NZ(Value, DefaultValue, Function(v) If(TypeOf v Is IConvertible, CStr(v), v.ToString()))
  End Function
  Friend Function NZInt(ByVal Value As Object, Optional ByVal DefaultValue As Integer = 0) As Integer
    ' CInt rounds half to even, so NZInt(2.5) gives 2 and NZInt("3.5") gives 4.
    Return _NZ(Value, DefaultValue, Function(v) CInt(v))
  End Function
  Friend Function NZBool(ByVal Value As Object, Optional ByVal DefaultValue As Boolean = False) As Boolean
    Return _NZ(Value, DefaultValue, Function(v) CBool(v))
  End Function
  Friend Function NZByte(ByVal Value As Object, Optional ByVal DefaultValue As Byte = 0) As Byte
    Return _NZ(Value, DefaultValue, Function(v) CByte(v))
  End Function
  ''' <summary>
  ''' Without a default, a NULL date comes back as Date.MinValue.
  ''' </summary>
  Friend Function NZDate(ByVal Value As Object, Optional ByVal DefaultValue As Date = Nothing) As Date
    Return _NZ(Value, DefaultValue, Function(v) CDate(v))
  End Function
  Friend Function NZDbl(ByVal Value As Object, Optional ByVal DefaultValue As Double = 0) As Double
    Return _NZ(Value, DefaultValue, Function(v) CDbl(v))
  End Function
  Friend Function NZDec(ByVal Value As Object, Optional ByVal DefaultValue As Decimal = 0) As Decimal
    Return _NZ(Value, DefaultValue, Function(v) CDec(v))
  End Function
  Friend Function NZSng(ByVal Value As Object, Optional ByVal DefaultValue As Single = 0) As Single
    Return _NZ(Value, DefaultValue, Function(v) CSng(v))
  End Function
#End Region

#Region "   SQL-safety helpers   "
  ''' <summary>
  ''' Either a bracketed name with no closing bracket inside, or a plain name that starts with a
  ''' letter, _, # or @ and goes on with word characters, #, @ or $.
  ''' </summary>
  Private Const _IdPart As String = "(\[[^\]]+\]|[A-Za-z_#@][\w#@$]*)"

  ' Keeps only identifier characters; longer than MaxLen: truncated if Truncate, else rejected ("").
  Friend Function SanitizeField(ByVal Name As String, ByVal MaxLen As Integer, Optional ByVal Truncate As Boolean = False) As String
    ' Every character other than word characters, dots and brackets is removed before the length
    ' test, e.g. "name; DROP" becomes "nameDROP".
    Dim s As String = Regex.Replace(NZStr(Name), "[^\w\.\[\]]", "")
    If Len(s) > MaxLen Then s = If(Truncate, Left(s, MaxLen), "")
    Return s
  End Function

  ' Returns the name (or comma list of names, each optionally ASC/DESC when AllowSortDir) unchanged if it is one, else "".
  Friend Function CheckSanitizeField(ByVal Name As String, Optional ByVal AllowSortDir As Boolean = True) As String
    ' Each comma-separated item must match on its own, e.g. "a.b DESC, [c d]" passes and "a b"
    ' fails; an empty name also fails, and a passing name is returned trimmed with its inner
    ' spacing kept.
    Dim item As String = "^\s*" & _IdPart & "(\." & _IdPart & ")*" & If(AllowSortDir, "(\s+(ASC|DESC))?", "") & "\s*$"
    For Each p As String In Split(NZStr(Name), ",")
      If Not Regex.IsMatch(p, item, RegexOptions.IgnoreCase) Then Return ""
    Next
    Return Trim(Name)
  End Function

  ' "schema.obj", "[schema].[obj]" or "col" -> "[schema].[obj]" / "[col]"
  Friend Function CheckSanitizeDBObj(ByVal Name As String) As String
    Dim parts As New List(Of String)
    ' Bracketed parts and runs without dots or brackets each become one part, so "dbo.tbl" gives
    ' "[dbo].[tbl]", "a..b" gives "[a].[b]" and an empty name gives "[]".
    For Each m As Match In Regex.Matches(NZStr(Name), "\[([^\]]*)\]|([^\.\[\]]+)")
      parts.Add(m.Groups(1).Value & m.Groups(2).Value)
    Next
    Return "[" & String.Join("].[", parts) & "]"
  End Function

  ' True when the text holds more than a single query (IsFilter: a WHERE predicate, which may not hold a query either).
  Friend Function CheckNaughtySQL(ByVal SQL As String, ByVal IsFilter As Boolean) As Boolean
    Dim words As String = "INSERT|UPDATE|DELETE|DROP|ALTER|CREATE|TRUNCATE|EXEC|EXECUTE|MERGE|GRANT|REVOKE|DENY|SHUTDOWN|BACKUP|RESTORE|DBCC|OPENROWSET|OPENQUERY|INTO|xp_\w*|sp_\w*" & _
      If(IsFilter, "|SELECT|UNION", "")
    Return Regex.IsMatch(NZStr(SQL), ";|--|/\*|\b(" & words & ")\b", RegexOptions.IgnoreCase)
  End Function
#End Region

End Module
