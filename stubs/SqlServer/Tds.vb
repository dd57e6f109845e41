' Stand-in for Microsoft SQL Server: the TDS 7.4 side of one client connection (System.Data.SqlClient talks to it).
Imports System.Net.Sockets
Imports SqlServerStandIn.Sql

''' <summary>
''' Builds TDS response tokens into an in-memory buffer (TdsOut) and serves one client connection
''' (Tds). Tds reads packetized requests and dispatches prelogin, login, batch, RPC and
''' transaction-manager requests to a Session, then sends each reply back in packets. A new TdsOut
''' is created for each request and set as the session's writer before dispatch, so rows the session
''' writes end up in the same reply. A request with the reset flag set calls Tran(3) and clears
''' NoCount and FmtOnly before it runs.
''' </summary>
Public Class TdsOut
    Public M As New IO.MemoryStream
    Public W As New IO.BinaryWriter(M)
    Public Shared Coll As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub B(x As Integer)
        W.Write(CByte(x And 255))
    End Sub
    Public Sub U16(x As Integer)
        W.Write(CUShort(x And &HFFFF))
    End Sub
    Public Sub BV(s As String)
        If s.Length > 128 Then s = s.Substring(0, 128)
        B(s.Length) : W.Write(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub Done(tok As Integer, st As Integer, cmd As Integer, cnt As Long)
        B(tok) : U16(st) : U16(cmd) : W.Write(cnt)
    End Sub
    Public Sub EnvS(ty As Integer, nv As String, ov As String)
        B(&HE3) : U16(3 + 2 * (nv.Length + ov.Length)) : B(ty) : BV(nv) : BV(ov)
    End Sub
    Public Sub EnvB(ty As Integer, nv As Byte(), ov As Byte())
        B(&HE3) : U16(3 + nv.Length + ov.Length) : B(ty) : B(nv.Length) : W.Write(nv) : B(ov.Length) : W.Write(ov)
    End Sub
    Sub Tok(t As Integer, x As TdsOut)
        B(t) : U16(CInt(x.M.Length)) : W.Write(x.M.ToArray)
    End Sub
    Public Sub Err(n As Integer, msg As String)
        Dim x As New TdsOut
        x.W.Write(n) : x.B(1) : x.B(16) : x.U16(msg.Length) : x.W.Write(Encoding.Unicode.GetBytes(msg)) : x.BV("SQLSTANDIN") : x.BV("") : x.W.Write(1)
        Tok(&HAA, x)
    End Sub
    Public Sub LoginAck()
        Dim x As New TdsOut
        x.B(1) : x.W.Write(New Byte() {&H74, 0, 0, 4}) : x.BV("Microsoft SQL Server") : x.W.Write(New Byte() {15, 0, 7, &HD0})
        Tok(&HAD, x)
    End Sub

    Public Sub TypeInfo(k As String)
        Select Case k(0)
            Case "i"c : B(&H26) : B(4)
            Case "l"c : B(&H26) : B(8)
            Case "b"c : B(&H68) : B(1)
            Case "f"c : B(&H6D) : B(8)
            Case "d"c : Dim ps = k.Substring(1).Split(","c) : B(&H6C) : B(17) : B(CInt(ps(0))) : B(CInt(ps(1)))
            Case "t"c : B(&H6F) : B(8)
            Case "g"c : B(&H24) : B(16)
            Case "s"c : B(&HE7) : U16(8000) : W.Write(Coll)
            Case "S"c : B(&HE7) : U16(&HFFFF) : W.Write(Coll)
            Case "x"c : B(&HA5) : U16(8000)
            Case "X"c : B(&HA5) : U16(&HFFFF)
        End Select
    End Sub

    Public Sub Val(k As String, v As Object)
        Select Case k(0)
            Case "i"c : If v Is Nothing Then B(0) Else B(4) : W.Write(CInt(v))
            Case "l"c : If v Is Nothing Then B(0) Else B(8) : W.Write(CLng(v))
            Case "b"c : If v Is Nothing Then B(0) Else B(1) : B(If(CBool(v), 1, 0))
            Case "f"c : If v Is Nothing Then B(0) Else B(8) : W.Write(CDbl(v))
            Case "g"c : If v Is Nothing Then B(0) Else B(16) : W.Write(CType(v, Guid).ToByteArray)
            Case "d"c
                If v Is Nothing Then B(0) : Return
                Dim sc = CInt(k.Split(","c)(1)), d = Decimal.Round(CDec(v), sc)
                For j = 1 To sc : d *= 10D : Next
                Dim bits = Decimal.GetBits(Decimal.Truncate(d))
                B(17) : B(If(d < 0, 0, 1)) : W.Write(bits(0)) : W.Write(bits(1)) : W.Write(bits(2)) : W.Write(0)
            Case "t"c
                ' Dates before 1753 are sent as NULL here, unlike SQL Server, whose datetime
                ' cannot hold them and raises an error instead.
                If v Is Nothing OrElse CDate(v).Year < 1753 Then B(0) : Return
                Dim d = CDate(v), days = (d.Date - #1/1/1900#).Days, t = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))
                If t >= 25920000 Then days += 1 : t = 0
                B(8) : W.Write(days) : W.Write(CInt(t))
            Case "s"c, "x"c
                If v Is Nothing Then U16(&HFFFF) : Return
                Dim bs = Bytes(v) : U16(bs.Length) : W.Write(bs)
            Case "S"c, "X"c
                If v Is Nothing Then W.Write(ULong.MaxValue) : Return
                Dim bs = Bytes(v) : W.Write(CULng(bs.Length))
                If bs.Length > 0 Then W.Write(bs.Length) : W.Write(bs)
                W.Write(0)
        End Select
    End Sub

    Shared Function Bytes(v As Object) As Byte()
        Return If(TypeOf v Is Byte(), CType(v, Byte()), Encoding.Unicode.GetBytes(CStr(v)))
    End Function

    Public Sub Result(rs As RS)
        B(&H81) : U16(rs.N.Count)
        For i = 0 To rs.N.Count - 1
            W.Write(0) : U16(9) : TypeInfo(rs.K(i)) : BV(If(rs.N(i), ""))
        Next
        For Each row In rs.Rows
            B(&HD1)
            For i = 0 To row.Length - 1 : Val(rs.K(i), row(i)) : Next
        Next
    End Sub

    Public Sub RetVal(ord As Integer, name As String, ty As String, v As Object)
        Dim k = KindOf(ty)
        If k Is Nothing Then k = If(v Is Nothing, "s", KindOfVal(v))
        Try
            If v IsNot Nothing Then v = CvK(k, v)
        Catch ex As Exception
            k = "s" : v = ToStr(v)
        End Try
        If k = "s" OrElse k = "T" Then k = "S" : v = ToStr(v)
        If k = "x" Then k = "X"
        B(&HAC) : U16(ord) : BV(name) : B(1) : W.Write(0) : U16(9) : TypeInfo(k) : Val(k, v)
    End Sub
End Class

Public Class Tds
    Class Prm
        Public N As String, St As Integer, Ty As String, V As Object
    End Class

    Dim C As TcpClient, S As NetworkStream, Ses As Session, Pid As Byte, DbFile As String, TranId As Long
    Shared Latin As Encoding = Encoding.GetEncoding(28591)

    Public Sub New(c As TcpClient, dbf As String)
        Me.C = c : DbFile = dbf
    End Sub

    Public Sub Serve()
        Try
            S = C.GetStream()
            Ses = New Session(DbFile)
            Do
                Dim typ, st As Integer, m = ReadMsg(typ, st)
                If m Is Nothing Then Exit Do
                Dim o As New TdsOut : Ses.W = o : Session.Cur = Ses
                If (st And 8) <> 0 Then Ses.Tran(3) : Ses.NoCount = False : Ses.FmtOnly = False
                Select Case typ
                    Case &H12 : Prelogin(o)
                    Case &H10 : Login(m, o)
                    Case 1 : Batch(m, o)
                    Case 3 : Rpc(m, o)
                    Case &HE : TranReq(m, o)
                    Case 6 : o.Done(&HFD, &H20, 0, 0)
                    Case Else : o.Err(50000, "Unsupported request type " & typ) : o.Done(&HFD, 2, 0, 0)
                End Select
                Send(o.M.ToArray)
            Loop
        Catch ex As Exception
        Finally
            Try
                If Ses IsNot Nothing Then Ses.Tran(3) : Ses.Db.Close()
            Catch ex As Exception
            End Try
            C.Close()
        End Try
    End Sub

    Function ReadN(b As Byte(), n As Integer) As Boolean
        Dim o = 0
        Do While o < n
            Dim r = S.Read(b, o, n - o)
            If r <= 0 Then Return False
            o += r
        Loop
        Return True
    End Function

    Function ReadMsg(ByRef typ As Integer, ByRef st As Integer) As Byte()
        Dim ms As New IO.MemoryStream, h(7) As Byte, first = True
        Do
            If Not ReadN(h, 8) Then Return Nothing
            If first Then typ = h(0) : st = h(1) : first = False
            Dim len = CInt(h(2)) * 256 + h(3) - 8, b(Math.Max(len, 0) - 1) As Byte
            If len > 0 AndAlso Not ReadN(b, len) Then Return Nothing
            ms.Write(b, 0, b.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray
        Loop
    End Function

    Sub Send(d As Byte())
        Dim p = 0
        Do
            Dim n = Math.Min(4088, d.Length - p)
            Dim h As Byte() = {4, CByte(If(p + n >= d.Length, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, Pid, 0}
            Pid = CByte((Pid + 1) And 255)
            S.Write(h, 0, 8) : S.Write(d, p, n) : p += n
        Loop While p < d.Length
    End Sub

    Sub Prelogin(o As TdsOut)
        Dim opts = {0, 26, 6, 1, 32, 1, 2, 33, 1, 3, 34, 0, 4, 34, 1}
        For i = 0 To 14 Step 3
            o.B(opts(i)) : o.B(opts(i + 1) >> 8) : o.B(opts(i + 1)) : o.B(0) : o.B(opts(i + 2))
        Next
        o.B(&HFF) : o.W.Write(New Byte() {15, 0, 7, &HD0, 0, 0, 2, 0, 0})
    End Sub

    ''' <summary>
    ''' Login reads only the packet size and database name and ignores the user name and password,
    ''' so it always acknowledges, unlike SQL Server, which rejects bad credentials.
    ''' </summary>
    Sub Login(m As Byte(), o As TdsOut)
        Dim db = "master", ps = 8000
        Try
            ps = BitConverter.ToInt32(m, 8)
            Dim ln = BitConverter.ToUInt16(m, 70)
            If ln > 0 Then db = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), ln * 2)
        Catch ex As Exception
        End Try
        o.EnvB(7, TdsOut.Coll, {})
        o.EnvS(4, CStr(ps), "4096")
        o.EnvS(1, db, "master")
        o.LoginAck()
        o.Done(&HFD, 0, 0, 0)
    End Sub

    Sub Fail(o As TdsOut, ex As Exception, tok As Integer)
        Dim e = ErrOf(ex)
        If e.Number = 50000 Then Console.Error.WriteLine("error: " & e.Message & If(TypeOf ex Is SqlErr, "", " " & ex.GetType.Name))
        o.Err(e.Number, e.Message) : o.Done(tok, 2, 0, 0)
    End Sub

    Sub Batch(m As Byte(), o As TdsOut)
        Dim hl = BitConverter.ToInt32(m, 0)
        Ses.InProc = False : Ses.RowCount = 0
        Try
            Ses.Run(Encoding.Unicode.GetString(m, hl, m.Length - hl))
            o.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            Fail(o, ex, &HFD)
        End Try
    End Sub

    Sub TranReq(m As Byte(), o As TdsOut)
        Try
            Dim rq = BitConverter.ToUInt16(m, BitConverter.ToInt32(m, 0))
            If rq = 5 Then Ses.Tran(1) : TranId += 1 : o.EnvB(8, BitConverter.GetBytes(TranId), {})
            If rq = 7 OrElse rq = 8 Then Ses.Tran(If(rq = 7, 2, 3)) : o.EnvB(If(rq = 7, 9, 10), {}, BitConverter.GetBytes(TranId))
            o.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            Fail(o, ex, &HFD)
        End Try
    End Sub

    Sub Rpc(m As Byte(), o As TdsOut)
        Try
            Dim p = BitConverter.ToInt32(m, 0), nl As Integer = BitConverter.ToUInt16(m, p), name = "", id = 0
            p += 2
            If nl = &HFFFF Then id = BitConverter.ToUInt16(m, p) : p += 2 Else name = Encoding.Unicode.GetString(m, p, nl * 2) : p += nl * 2
            p += 2
            Dim ps As New List(Of Prm)
            Do While p < m.Length AndAlso m(p) <> &HFF AndAlso m(p) <> &H80
                ps.Add(ReadParam(m, p))
            Loop
            Ses.InProc = True
            ' Only sp_executesql, by id or by name, and named procedures known to Procedures run
            ' here. Any other system procedure id, such as sp_prepare or sp_execute, fails with
            ' error 50000, unlike SQL Server, which accepts them.
            If id = 10 OrElse name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                Dim vs As New Dictionary(Of String, Var)
                For j = 2 To ps.Count - 1 : vs(ps(j).N.ToLowerInvariant) = New Var(ps(j).Ty, ps(j).V) : Next
                Ses.Run(CStr(ps(0).V), vs)
                For j = 2 To ps.Count - 1
                    If (ps(j).St And 1) <> 0 Then o.RetVal(j, ps(j).N, ps(j).Ty, vs(ps(j).N.ToLowerInvariant).V)
                Next
            ElseIf id = 0 Then
                Dim args = ps.Select(Function(x) x.V).ToArray, res As New List(Of DataTable), pn = Bare(Parts(name).Last)
                If Not Procedures.RunProcedure(Ses.Db, pn, args, res) Then Throw New SqlErr(2812, "Could not find stored procedure '" & pn & "'.")
                For Each dt In res.Where(Function(x) x.Columns.Count > 0)
                    o.Result(FromTable(dt)) : o.Done(&HFF, &H11, &HC1, dt.Rows.Count)
                Next
                o.B(&H79) : o.W.Write(0)
                For j = 0 To ps.Count - 1
                    If (ps(j).St And 1) <> 0 Then o.RetVal(j, ps(j).N, ps(j).Ty, args(j))
                Next
            Else
                Throw New SqlErr(50000, "Unsupported RPC procedure id " & id)
            End If
            o.Done(&HFE, 0, 0, 0)
        Catch ex As Exception
            Fail(o, ex, &HFE)
        End Try
    End Sub

    Function ReadParam(m As Byte(), ByRef p As Integer) As Prm
        Dim r As New Prm, nl = m(p)
        r.N = Encoding.Unicode.GetString(m, p + 1, nl * 2) : p += 1 + nl * 2
        r.St = m(p) : Dim t = m(p + 1) : p += 2
        Select Case t
            Case &H26, &H68, &H6D, &H6F, &H24, &H6C, &H6A
                Dim ml = m(p), pr = 0, sc = 0 : p += 1
                If t = &H6C OrElse t = &H6A Then pr = m(p) : sc = m(p + 1) : p += 2
                Dim l = m(p) : p += 1
                r.Ty = Choose(Array.IndexOf(New Integer() {&H26, &H68, &H6D, &H6F, &H24}, CInt(t)) + 1, If(ml = 8, "bigint", "int"), "bit", "float", "datetime", "uniqueidentifier")
                If r.Ty Is Nothing Then r.Ty = "decimal(" & pr & "," & sc & ")"
                If l > 0 Then
                    Select Case t
                        Case &H26 : r.V = If(l = 1, CLng(m(p)), If(l = 2, CLng(BitConverter.ToInt16(m, p)), If(l = 4, CLng(BitConverter.ToInt32(m, p)), BitConverter.ToInt64(m, p))))
                        Case &H68 : r.V = m(p) <> 0
                        Case &H6D : r.V = If(l = 4, CDbl(BitConverter.ToSingle(m, p)), BitConverter.ToDouble(m, p))
                        Case &H6F
                            r.V = If(l = 8, #1/1/1900#.AddDays(BitConverter.ToInt32(m, p)).AddSeconds(BitConverter.ToInt32(m, p + 4) / 300.0),
                                            #1/1/1900#.AddDays(BitConverter.ToUInt16(m, p)).AddMinutes(BitConverter.ToUInt16(m, p + 2)))
                            r.V = New Date(CDate(r.V).Ticks - CDate(r.V).Ticks Mod TimeSpan.TicksPerMillisecond)
                        Case &H24 : r.V = New Guid(m.Skip(p).Take(16).ToArray).ToString.ToUpperInvariant
                        Case Else
                            Dim bs(15) As Byte : Array.Copy(m, p + 1, bs, 0, Math.Min(16, l - 1))
                            ' Decimal and numeric parameters become Double here, so values with
                            ' more than about 15 significant digits lose precision, unlike SQL
                            ' Server, which keeps the exact decimal.
                            r.V = CDbl(New Decimal(BitConverter.ToInt32(bs, 0), BitConverter.ToInt32(bs, 4), BitConverter.ToInt32(bs, 8), m(p) = 0, CByte(sc)))
                    End Select
                End If
                p += l
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD
                Dim ml As Integer = BitConverter.ToUInt16(m, p), bin = t = &HA5 OrElse t = &HAD, bs As Byte() = Nothing : p += 2
                If Not bin Then p += 5
                If ml = &HFFFF Then
                    Dim tl = BitConverter.ToUInt64(m, p) : p += 8
                    If tl <> ULong.MaxValue Then
                        Dim ms As New IO.MemoryStream
                        Do
                            Dim cl = BitConverter.ToInt32(m, p) : p += 4
                            If cl = 0 Then Exit Do
                            ms.Write(m, p, cl) : p += cl
                        Loop
                        bs = ms.ToArray
                    End If
                Else
                    Dim l As Integer = BitConverter.ToUInt16(m, p) : p += 2
                    If l <> &HFFFF Then bs = m.Skip(p).Take(l).ToArray : p += l
                End If
                r.Ty = If(bin, "varbinary(max)", If(t = &HE7 OrElse t = &HEF, "nvarchar(max)", "varchar(max)"))
                If bs IsNot Nothing Then r.V = If(bin, CObj(bs), If(t = &HE7 OrElse t = &HEF, Encoding.Unicode.GetString(bs), Latin.GetString(bs)))
            Case &H63, &H23, &H22
                p += If(t = &H22, 4, 9)
                Dim l = BitConverter.ToInt32(m, p) : p += 4
                r.Ty = If(t = &H63, "nvarchar(max)", If(t = &H23, "varchar(max)", "varbinary(max)"))
                If l >= 0 Then
                    Dim bs = m.Skip(p).Take(l).ToArray : p += l
                    r.V = If(t = &H63, Encoding.Unicode.GetString(bs), If(t = &H23, CObj(Latin.GetString(bs)), bs))
                End If
            Case &H28, &H2A
                Dim sc = If(t = &H2A, CInt(m(p)), 0) : If t = &H2A Then p += 1
                Dim l = m(p) : p += 1
                r.Ty = If(t = &H28, "date", "datetime2")
                If l > 0 Then
                    Dim tl = l - 3, tm As Long = 0
                    For j = tl - 1 To 0 Step -1 : tm = tm * 256 + m(p + j) : Next
                    Dim dd = m(p + tl) Or (CInt(m(p + tl + 1)) << 8) Or (CInt(m(p + tl + 2)) << 16)
                    r.V = New Date(1, 1, 1).AddDays(dd).AddTicks(CLng(tm * 10 ^ (7 - sc)))
                End If
                p += l
            Case Else
                ' Parameter types not handled above, such as money, xml or table-valued
                ' parameters, are rejected here, unlike SQL Server, which accepts them.
                Throw New SqlErr(50000, "Unsupported parameter type 0x" & Hex(t) & " for " & r.N)
        End Select
        Return r
    End Function
End Class
