' Stand-in for Microsoft SQL Server: reads T-SQL batches, translates them to SQLite and runs them (Mono.Data.Sqlite).
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports SqlServerStandIn.Sql

Public Class SqlErr
    Inherits Exception
    Public Number As Integer
    Public Sub New(n As Integer, m As String)
        MyBase.New(m) : Number = n
    End Sub
End Class

Public Class Tk
    Public K As Char, T As String, Kids As List(Of Tk)
    Public Sub New(k As Char, t As String, Optional kids As List(Of Tk) = Nothing)
        Me.K = k : Me.T = t : Me.Kids = kids
    End Sub
    Public Function Op(s As String) As Boolean
        Return K = "o"c AndAlso T = s
    End Function
End Class

Public Class St
    Public K As String, T As List(Of Tk), A As List(Of St), B As List(Of St)
End Class

Public Class Var
    Public Ty As String, V As Object
    Public Sub New(t As String, v As Object)
        Ty = t : Me.V = v
    End Sub
End Class

Public Class RS
    Public N As New List(Of String), K As New List(Of String), Rows As New List(Of Object())
End Class

Public NotInheritable Class Sql
    Public Shared Inv As CultureInfo = CultureInfo.InvariantCulture
    Public Const DF As String = "yyyy-MM-dd HH:mm:ss.fff"
    Shared Starts As New HashSet(Of String)(Split("SELECT INSERT UPDATE DELETE DECLARE SET EXEC EXECUTE IF BEGIN END ELSE WHILE RETURN PRINT CREATE DROP ALTER TRUNCATE COMMIT ROLLBACK RAISERROR THROW GO USE MERGE"))
    Public Shared Reserved As New HashSet(Of String)(Split("SELECT FROM WHERE AND OR NOT ON AS WHEN THEN ELSE END CASE SET VALUES IS LIKE IN BETWEEN BY ORDER GROUP HAVING JOIN INNER LEFT RIGHT OUTER FULL CROSS UNION ALL DISTINCT TOP INTO EXISTS ESCAPE ASC DESC LIMIT OFFSET ROWS ROW FETCH NEXT ONLY RETURN IF BEGIN INSERT UPDATE DELETE EXEC DECLARE WITH OUTPUT COLLATE PERCENT TIES OVER PARTITION EXCEPT INTERSECT"))

    Public Shared Function IsW(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c
    End Function

    Public Shared Function Lex(s As String) As List(Of Tk)
        Dim root As New List(Of Tk), st As New Stack(Of List(Of Tk)), cur = root, i = 0, n = s.Length
        Do While i < n
            Dim c = s(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso s(i + 1) = "-"c Then
                Do While i < n AndAlso s(i) <> vbLf : i += 1 : Loop
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso s(i + 1) = "*"c Then
                Dim e = s.IndexOf("*/", i + 2) : i = If(e < 0, n, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso s(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                Dim sb As New StringBuilder : i += 1
                Do
                    If i >= n Then Throw New SqlErr(105, "Unclosed quotation mark after the character string '" & sb.ToString & "'.")
                    If s(i) = "'"c Then
                        If i + 1 < n AndAlso s(i + 1) = "'"c Then
                            sb.Append("'"c) : i += 2
                        Else
                            i += 1 : Exit Do
                        End If
                    Else
                        sb.Append(s(i)) : i += 1
                    End If
                Loop
                cur.Add(New Tk("s"c, sb.ToString))
            ElseIf c = "("c Then
                Dim g As New Tk("g"c, "(", New List(Of Tk)) : cur.Add(g) : st.Push(cur) : cur = g.Kids : i += 1
            ElseIf c = ")"c Then
                If st.Count = 0 Then Throw New SqlErr(102, "Incorrect syntax near ')'.")
                cur = st.Pop() : i += 1
            ElseIf c = "@"c Then
                Dim j = i + 1
                Do While j < n AndAlso (IsW(s(j)) OrElse s(j) = "@"c) : j += 1 : Loop
                cur.Add(New Tk("v"c, s.Substring(i, j - i).ToLowerInvariant)) : i = j
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(s(i + 1))) Then
                Dim m = Regex.Match(s.Substring(i, Math.Min(60, n - i)), "^(0x[0-9a-fA-F]*|\d*\.?\d*([eE][-+]?\d+)?)")
                cur.Add(New Tk("n"c, m.Value)) : i += m.Length
            ElseIf IsW(c) OrElse c = "["c OrElse c = """"c Then
                Dim j = i
                Do
                    If s(j) = "["c OrElse s(j) = """"c Then
                        Dim e = s.IndexOf(If(s(j) = "["c, "]"c, """"c), j + 1) : j = If(e < 0, n, e + 1)
                    Else
                        Do While j < n AndAlso IsW(s(j)) : j += 1 : Loop
                    End If
                    If j + 1 < n AndAlso s(j) = "."c AndAlso s(j + 1) = "*"c Then j += 2 : Exit Do
                    If j + 1 < n AndAlso s(j) = "."c AndAlso (IsW(s(j + 1)) OrElse s(j + 1) = "["c OrElse s(j + 1) = """"c) Then j += 1 Else Exit Do
                Loop
                cur.Add(New Tk("i"c, s.Substring(i, j - i))) : i = j
            Else
                Dim two = If(i + 1 < n, s.Substring(i, 2), "")
                If Array.IndexOf({"<>", "!=", "<=", ">=", "||", "+=", "-=", "!<", "!>"}, two) >= 0 Then
                    cur.Add(New Tk("o"c, two)) : i += 2
                Else
                    cur.Add(New Tk("o"c, c)) : i += 1
                End If
            End If
        Loop
        If st.Count > 0 Then Throw New SqlErr(102, "Incorrect syntax near '('.")
        Return root
    End Function

    Public Shared Function KwOf(t As Tk) As String
        Return If(t IsNot Nothing AndAlso t.K = "i"c AndAlso t.T.IndexOf("."c) < 0 AndAlso t.T(0) <> "["c AndAlso t.T(0) <> """"c, t.T.ToUpperInvariant, "")
    End Function

    Public Shared Function Parts(s As String) As List(Of String)
        Dim r As New List(Of String), q = 0, b = False
        For i = 0 To s.Length - 1
            If s(i) = """"c Then b = Not b Else If s(i) = "["c Then b = True Else If s(i) = "]"c Then b = False
            If s(i) = "."c AndAlso Not b Then r.Add(s.Substring(q, i - q)) : q = i + 1
        Next
        r.Add(s.Substring(q)) : Return r
    End Function

    Public Shared Function Bare(s As String) As String
        If s.Length >= 2 AndAlso (s(0) = "["c OrElse s(0) = """"c) Then Return s.Substring(1, s.Length - 2)
        Return s
    End Function

    Public Shared Function LastName(t As Tk) As String
        Return If(t.K = "s"c, t.T, Bare(Parts(t.T).Last))
    End Function

    Public Shared Function R(L As List(Of Tk)) As String
        Dim sb As New StringBuilder
        For Each t In L
            If sb.Length > 0 Then sb.Append(" "c)
            Select Case t.K
                Case "s"c : sb.Append("'").Append(t.T.Replace("'", "''")).Append("'")
                Case "g"c : sb.Append("(").Append(R(t.Kids)).Append(")")
                Case Else : sb.Append(t.T)
            End Select
        Next
        Return sb.ToString
    End Function

    Public Shared Function Split2(L As List(Of Tk), Optional sep As String = ",") As List(Of List(Of Tk))
        Dim r As New List(Of List(Of Tk)), c As New List(Of Tk)
        For Each t In L
            If t.Op(sep) Then r.Add(c) : c = New List(Of Tk) Else c.Add(t)
        Next
        r.Add(c) : Return r
    End Function

    Public Shared Function Join2(items As IEnumerable(Of List(Of Tk))) As List(Of Tk)
        Dim r As New List(Of Tk)
        For Each it In items
            If r.Count > 0 Then r.Add(New Tk("o"c, ","))
            r.AddRange(it)
        Next
        Return r
    End Function

    Public Shared Function Grp(L As List(Of Tk)) As Tk
        Return New Tk("g"c, "(", L)
    End Function

    Public Shared Function TypeStr(L As List(Of Tk)) As String
        Return String.Join("", L.Select(Function(t) If(t.K = "g"c, "(" & R(t.Kids).Replace(" ", "") & ")", Bare(t.T)))).ToLowerInvariant
    End Function

    Public Shared Function BaseT(ty As String) As String
        If ty Is Nothing Then Return ""
        Dim p = ty.IndexOf("("c)
        Return If(p >= 0, ty.Substring(0, p), ty).Trim.ToLowerInvariant
    End Function

    Public Shared Function IsChr(b As String) As Boolean
        Return b.EndsWith("char") OrElse b.EndsWith("text") OrElse b = "sysname" OrElse b = "xml"
    End Function

    ' ---- parsing into statements ----
    Public Shared Function ParseList(L As List(Of Tk), ByRef i As Integer, stopAtEnd As Boolean) As List(Of St)
        Dim r As New List(Of St)
        Do
            Do While i < L.Count AndAlso L(i).Op(";") : i += 1 : Loop
            If i >= L.Count Then
                If stopAtEnd Then Throw New SqlErr(102, "Incorrect syntax: END expected.")
                Return r
            End If
            If stopAtEnd AndAlso KwOf(L(i)) = "END" Then i += 1 : Return r
            r.Add(ParseSt(L, i))
        Loop
    End Function

    Public Shared Sub Expect(L As List(Of Tk), ByRef i As Integer, kw As String)
        If i >= L.Count OrElse KwOf(L(i)) <> kw Then Throw New SqlErr(102, "Incorrect syntax: " & kw & " expected.")
        i += 1
    End Sub

    Public Shared Function ParseSt(L As List(Of Tk), ByRef i As Integer) As St
        Dim s As New St, k = KwOf(L(i)), k2 = If(i + 1 < L.Count, KwOf(L(i + 1)), "")
        s.K = k
        If k = "BEGIN" AndAlso k2 = "TRY" Then
            i += 2 : s.K = "TRY" : s.A = ParseList(L, i, True) : Expect(L, i, "TRY")
            Expect(L, i, "BEGIN") : Expect(L, i, "CATCH") : s.B = ParseList(L, i, True) : Expect(L, i, "CATCH")
        ElseIf k = "BEGIN" AndAlso (k2 = "TRAN" OrElse k2 = "TRANSACTION") Then
            i += 2 : s.K = "BEGINTRAN"
            If i < L.Count AndAlso L(i).K = "i"c AndAlso Not Starts.Contains(KwOf(L(i))) Then i += 1
        ElseIf k = "BEGIN" Then
            i += 1 : s.K = "BLOCK" : s.A = ParseList(L, i, True)
        ElseIf k = "IF" OrElse k = "WHILE" Then
            i += 1 : Dim j = i
            Do While j < L.Count AndAlso Not Starts.Contains(KwOf(L(j))) : j += 1 : Loop
            s.T = L.GetRange(i, j - i) : i = j
            If i >= L.Count OrElse s.T.Count = 0 Then Throw New SqlErr(102, "Incorrect syntax near '" & k & "'.")
            s.A = New List(Of St) From {ParseSt(L, i)}
            Dim j2 = i
            Do While j2 < L.Count AndAlso L(j2).Op(";") : j2 += 1 : Loop
            If k = "IF" AndAlso j2 < L.Count AndAlso KwOf(L(j2)) = "ELSE" Then i = j2 + 1 : s.B = New List(Of St) From {ParseSt(L, i)}
        ElseIf k = "ELSE" OrElse k = "END" Then
            Throw New SqlErr(156, "Incorrect syntax near the keyword '" & k & "'.")
        Else
            Dim j = i + 1, cd = 0
            Do While j < L.Count
                Dim t = L(j), kw = KwOf(t)
                If t.Op(";") Then Exit Do
                If kw = "CASE" Then cd += 1
                If kw = "END" AndAlso cd > 0 Then
                    cd -= 1
                ElseIf cd = 0 AndAlso Starts.Contains(kw) Then
                    Dim pk = KwOf(L(j - 1)), cont = False
                    If k = "CREATE" OrElse k = "ALTER" Then
                        cont = Not {"GO", "CREATE", "ALTER", "DROP", "INSERT"}.Contains(kw)
                    ElseIf kw = "SELECT" Then
                        cont = k = "INSERT" OrElse k = "WITH" OrElse {"UNION", "ALL", "EXCEPT", "INTERSECT"}.Contains(pk)
                    ElseIf kw = "SET" Then
                        cont = k = "UPDATE"
                    Else
                        cont = k = "WITH" AndAlso {"INSERT", "UPDATE", "DELETE"}.Contains(kw)
                    End If
                    If Not cont Then Exit Do
                End If
                j += 1
            Loop
            s.T = L.GetRange(i, j - i) : i = j
        End If
        Return s
    End Function

    ' ---- value conversions ----
    Public Shared Function ToStr(v As Object) As String
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        ' A date becomes "yyyy-MM-dd HH:mm:ss.fff" text in this stub; SQL Server's default
        ' conversion of datetime to a string gives the "Mon dd yyyy hh:miAM" style instead.
        If TypeOf v Is Date Then Return CDate(v).ToString(DF, Inv)
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
        If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(CType(v, Byte()))
        If TypeOf v Is Guid Then Return v.ToString.ToUpperInvariant
        Return Convert.ToString(v, Inv)
    End Function

    Public Shared Function TryDate(v As Object, ByRef d As Date) As Boolean
        If TypeOf v Is Date Then d = CDate(v) : Return True
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim
            If Date.TryParseExact(s, {DF, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd", "yyyyMMdd", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyyMMdd HH:mm:ss"}, Inv, DateTimeStyles.None, d) Then Return True
            Return Date.TryParse(s, Inv, DateTimeStyles.None, d)
        End If
        If TypeOf v Is Long OrElse TypeOf v Is Double OrElse TypeOf v Is Integer Then d = #1/1/1900#.AddDays(Convert.ToDouble(v)) : Return True
        Return False
    End Function

    Public Shared Function ToDate(v As Object) As Date
        Dim d As Date
        If TryDate(v, d) Then Return d
        Throw New SqlErr(241, "Conversion failed when converting date and/or time from character string.")
    End Function

    Public Shared Function Conv(v As Object, ty As String) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        Dim b = BaseT(ty), n = Regex.Match(If(ty, ""), "\((\d+)\)")
        Try
            Select Case b
                Case "bit"
                    ' In this stub, any string other than "1" or "true" gives False without error,
                    ' so '2' and 'abc' both give 0; SQL Server turns a nonzero numeric string into
                    ' 1 and fails on non-numeric text.
                    If TypeOf v Is String Then Dim s = CStr(v).Trim : Return s = "1" OrElse s.Equals("true", StringComparison.OrdinalIgnoreCase)
                    Return Convert.ToDouble(v, Inv) <> 0
                Case "int", "bigint", "smallint", "tinyint", "integer"
                    ' Every integer type goes through Double, is truncated and comes back as Long
                    ' with no range check. So the string '1.5' gives 1 and 3000000000 passes as
                    ' int. SQL Server fails on '1.5' with error 245 and raises an overflow error
                    ' outside each type's range.
                    Return CLng(Math.Truncate(Convert.ToDouble(If(TypeOf v Is String, CStr(v).Trim, v), Inv)))
                Case "float", "real", "decimal", "numeric", "money", "smallmoney"
                    ' Decimal, numeric and money values become Double in this stub, with no
                    ' precision or scale applied, so a cast of 1.005 to decimal(5,2) stays 1.005;
                    ' SQL Server rounds to the declared scale, giving 1.01, and keeps exact
                    ' decimals.
                    Return Convert.ToDouble(If(TypeOf v Is String, CStr(v).Trim, v), Inv)
                Case "datetime", "smalldatetime", "date", "datetime2", "datetimeoffset"
                    Dim d = ToDate(v)
                    Return If(b = "date", d.Date, d)
                Case "uniqueidentifier"
                    Return New Guid(ToStr(v)).ToString.ToUpperInvariant
                Case ""
                    Return v
                Case "varbinary", "binary", "image"
                    ' Text becomes UTF-8 bytes here whatever its declared type; SQL Server
                    ' converts nvarchar to UTF-16 little-endian bytes, so N'A' gives 0x4100 there
                    ' but 0x41 here.
                    Return If(TypeOf v Is Byte(), v, Encoding.UTF8.GetBytes(ToStr(v)))
                Case Else
                    Dim s = ToStr(v)
                    ' Text is cut only when the type names a length; SQL Server gives a CAST or
                    ' CONVERT to a character type without a length a length of 30, which cuts
                    ' longer values.
                    If n.Success AndAlso s.Length > CInt(n.Groups(1).Value) Then s = s.Substring(0, CInt(n.Groups(1).Value))
                    Return s
            End Select
        Catch ex As SqlErr
            Throw
        Catch ex As Exception
            Throw New SqlErr(245, "Conversion failed when converting the value '" & ToStr(v) & "' to data type " & b & ".")
        End Try
    End Function

    Public Shared Function ToDb(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Date Then Return CDate(v).ToString(DF, Inv)
        If TypeOf v Is Guid Then Return v.ToString.ToUpperInvariant
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return Convert.ToDouble(v)
        If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return Convert.ToInt64(v)
        Return v
    End Function

    Public Shared Function FromDb(v As Object) As Object
        Return If(TypeOf v Is DBNull, Nothing, v)
    End Function

    ' ---- result typing: kinds i l b f dP,S t g s S x X ----
    Public Shared Function KindOf(decl As String) As String
        Dim b = BaseT(decl)
        Select Case b
            Case "int", "smallint", "tinyint", "integer" : Return "i"
            Case "bigint" : Return "l"
            Case "bit", "boolean" : Return "b"
            Case "float", "real", "double" : Return "f"
            Case "decimal", "numeric", "money", "smallmoney"
                Dim m = Regex.Match(decl, "\(\s*(\d+)\s*(,\s*(\d+))?")
                If m.Success Then Return "d" & m.Groups(1).Value & "," & If(m.Groups(3).Success, m.Groups(3).Value, "0")
                Return If(b.EndsWith("money"), "d19,4", "d18,0")
            Case "datetime", "smalldatetime", "date", "datetime2", "datetimeoffset" : Return "t"
            Case "uniqueidentifier" : Return "g"
            Case "varbinary", "binary", "image", "blob" : Return "x"
            Case "" : Return Nothing
        End Select
        Return If(IsChr(b) OrElse b = "text", "s", Nothing)
    End Function

    Public Shared Function KindOfVal(v As Object) As String
        If TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then
            Dim l = Convert.ToInt64(v) : Return If(l > Integer.MaxValue OrElse l < Integer.MinValue, "l", "i")
        End If
        If TypeOf v Is Double OrElse TypeOf v Is Single Then Return "f"
        If TypeOf v Is Decimal Then Return "d38," & Math.Min(((Decimal.GetBits(CDec(v))(3) >> 16) And 255), 10)
        If TypeOf v Is Boolean Then Return "b"
        If TypeOf v Is Date Then Return "t"
        If TypeOf v Is Guid Then Return "g"
        If TypeOf v Is Byte() Then Return "x"
        If TypeOf v Is String AndAlso Regex.IsMatch(CStr(v), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$") Then Return "T"
        Return "s"
    End Function

    Public Shared Function Merge(a As String, b As String) As String
        If a Is Nothing OrElse a = b Then Return b
        If (a = "i" AndAlso b = "l") OrElse (a = "l" AndAlso b = "i") Then Return "l"
        If "il".Contains(a(0)) AndAlso b = "f" OrElse "il".Contains(b(0)) AndAlso a = "f" Then Return "f"
        If a(0) = "d"c AndAlso b(0) = "d"c Then Return If(String.CompareOrdinal(a, b) > 0, a, b)
        Return "s"
    End Function

    Public Shared Function CvK(k As String, v As Object) As Object
        Select Case k(0)
            Case "i"c : Return Convert.ToInt32(v, Inv)
            Case "l"c : Return Convert.ToInt64(v, Inv)
            Case "b"c : Return Conv(v, "bit")
            Case "f"c : Return Convert.ToDouble(v, Inv)
            Case "d"c : Return Convert.ToDecimal(v, Inv)
            Case "t"c : Dim d As Date : If TryDate(v, d) Then Return d Else Throw New FormatException
            Case "g"c : Return If(TypeOf v Is Guid, v, New Guid(CStr(v)))
            Case "x"c : Return CType(v, Byte())
        End Select
        Return ToStr(v)
    End Function

    ' fix the kinds of a result's columns from declared types (or Nothing) and the values
    Public Shared Sub Fin(rs As RS, decl As String())
        For cc = 0 To rs.N.Count - 1
            Dim c = cc, k = KindOf(decl(c))
            If k Is Nothing Then
                For Each row In rs.Rows
                    If row(c) IsNot Nothing Then k = Merge(k, KindOfVal(row(c)))
                Next
                If k Is Nothing Then k = "s"
                If k = "T" Then k = "t"
            End If
            Try
                For Each row In rs.Rows
                    If row(c) IsNot Nothing Then row(c) = CvK(k, row(c))
                Next
            Catch ex As Exception
                k = If(k = "i" AndAlso rs.Rows.All(Function(r) r(c) Is Nothing OrElse TypeOf r(c) Is Long OrElse TypeOf r(c) Is Integer), "l", "s")
                For Each row In rs.Rows
                    row(c) = If(k = "l", row(c), ToStr(row(c)))
                Next
            End Try
            If k = "s" AndAlso rs.Rows.Any(Function(r) r(c) IsNot Nothing AndAlso CStr(r(c)).Length > 4000) Then k = "S"
            If k = "x" AndAlso rs.Rows.Any(Function(r) r(c) IsNot Nothing AndAlso CType(r(c), Byte()).Length > 8000) Then k = "X"
            rs.K.Add(k)
        Next
    End Sub

    Public Shared Function FromTable(dt As DataTable) As RS
        Dim rs As New RS, decl As New List(Of String)
        For Each c As DataColumn In dt.Columns
            rs.N.Add(c.ColumnName)
            Dim t = c.DataType
            decl.Add(If(t Is GetType(Boolean), "bit", If(t Is GetType(Date), "datetime", If(t Is GetType(Double) OrElse t Is GetType(Single), "float", If(t Is GetType(Guid), "uniqueidentifier",
                     If(t Is GetType(Byte()), "varbinary", If(t Is GetType(Integer) OrElse t Is GetType(Short) OrElse t Is GetType(Byte), "int", If(t Is GetType(String), "nvarchar", Nothing))))))))
        Next
        For Each row As DataRow In dt.Rows
            If row.RowState <> DataRowState.Deleted Then rs.Rows.Add(row.ItemArray.Select(AddressOf FromDb).ToArray)
        Next
        Fin(rs, decl.ToArray) : Return rs
    End Function

    Public Shared Function ErrOf(ex As Exception) As SqlErr
        If TypeOf ex Is SqlErr Then Return CType(ex, SqlErr)
        Dim m = ex.Message.Trim, ls = m.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries), mm As Match
        If TypeOf ex Is SqliteException AndAlso ls.Length > 1 Then m = ls.Last.Trim
        mm = Regex.Match(m, "no such table: (\S+)")
        If mm.Success Then Return New SqlErr(208, "Invalid object name '" & mm.Groups(1).Value & "'.")
        mm = Regex.Match(m, "no such column: (\S+)")
        If mm.Success Then Return New SqlErr(207, "Invalid column name '" & mm.Groups(1).Value & "'.")
        If m.Contains("UNIQUE constraint failed") Then Return New SqlErr(2627, "Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key (" & m & ").")
        mm = Regex.Match(m, "NOT NULL constraint failed: (\S+)")
        ' The message always says INSERT and names the column as SQLite reports it; SQL Server
        ' names the table separately and the statement that failed, such as UPDATE.
        If mm.Success Then Return New SqlErr(515, "Cannot insert the value NULL into column '" & mm.Groups(1).Value & "'; column does not allow nulls. INSERT fails.")
        mm = Regex.Match(m, "no such function: (\S+)")
        If mm.Success Then Return New SqlErr(195, "'" & mm.Groups(1).Value & "' is not a recognized built-in function name.")
        If m.Contains("syntax error") OrElse m.Contains("incomplete input") Then Return New SqlErr(102, "Incorrect syntax: " & m)
        Return New SqlErr(50000, m)
    End Function
End Class

<SqliteFunction(Name:="sqlsrv", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class SqlSrvFn
    Inherits SqliteFunction
    Public Overrides Function Invoke(a As Object()) As Object
        Dim s = Session.Cur
        Try
            Return ToDb(s.Builtin(CStr(a(0)), a.Skip(1).Select(AddressOf FromDb).ToArray))
        Catch ex As Exception
            If s IsNot Nothing AndAlso s.Pend Is Nothing Then s.Pend = ErrOf(ex)
            Return DBNull.Value
        End Try
    End Function
End Class
