' Stand-in for Microsoft SQL Server: command line, database creation from the T-SQL schema (and the stand-in's own table), the TCP listener.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        Dim port = 0, db = "", schema = "", seed = ""
        For i = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--db" : db = args(i + 1)
                Case "--schema" : schema = args(i + 1)
                Case "--seed" : seed = args(i + 1)
            End Select
        Next
        If port = 0 OrElse db = "" Then Console.Error.WriteLine("usage: SqlServerStandIn.exe --port N --db FILE --schema FILE [--seed FILE]") : Return 2
        SqliteFunction.RegisterFunction(GetType(SqlSrvFn))
        If Not File.Exists(db) Then
            Try
                Dim s As New Session(db)
                s.Q("PRAGMA journal_mode=WAL")
                For Each f In {schema, seed}
                    If f = "" Then Continue For
                    s.Tran(1)
                    For Each e In s.RunScript(File.ReadAllText(f) & If(f = schema, vbLf & "GO" & vbLf & Procedures.TabDataTable, ""))
                        Console.Error.WriteLine(Path.GetFileName(f) & ": could not take: " & e)
                    Next
                    s.Tran(2)
                Next
                s.Db.Close()
            Catch ex As Exception
                Console.Error.WriteLine("database creation failed: " & ex.Message)
                File.Delete(db) : Return 1
            End Try
        End If
        ' Accepts connections only on the loopback address, while SQL Server can also listen on
        ' other network interfaces.
        Dim l As New TcpListener(IPAddress.Loopback, port)
        l.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port) : Console.Out.Flush()
        Do
            Dim t As New Thread(AddressOf New Tds(l.AcceptTcpClient(), db).Serve) With {.IsBackground = True}
            t.Start()
        Loop
    End Function
End Module
