Imports System.Data.SqlClient

''' <summary>
''' Starts the application the way its users do (start.sh: the SQL Server stand-in, nginx and fastcgi-mono-server4)
''' on free ports with a fresh database, and stops what it started by PID when the tests are done.
''' </summary>
Public Class AppFixture
    Implements IDisposable

    Public ReadOnly BaseUrl As String
    Public ReadOnly ConnStr As String
    Public ReadOnly AdminID As Integer = 1
    Public ReadOnly EventPort As Integer = FreeUdpPort(), PrintPort As Integer = FreeUdpPort(), ExtAppPort As Integer = FreeUdpPort()
    Public ReadOnly PrintDir As String
    Private ReadOnly Server As Process
    Private ReadOnly DataDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "syvevex-test-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim Root As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        Dim Port As Integer = FreePort(), DBPort As Integer = FreePort()
        BaseUrl = "http://127.0.0.1:" & Port & "/SyveVex/"
        ConnStr = "Data Source=127.0.0.1," & DBPort & ";Initial Catalog=SyveVex;User ID=sa;Password=syvevex;Encrypt=false"
        PrintDir = IO.Path.Combine(DataDir, "Print")
        IO.Directory.CreateDirectory(PrintDir)
        ' The test database's seed: the administrator (LoginID 1) and the settings that point the services at free ports.
        Dim Seed As String = IO.Path.Combine(DataDir, "seed.sql")
        IO.File.WriteAllText(Seed, String.Join(vbLf & "GO" & vbLf, {
            "INSERT INTO tblSecLogins (LoginName, DispName, FirstName, LastName) VALUES (N'admin', N'Test Administrator', N'Test', N'Administrator')",
            "INSERT INTO tblSecGroups (GroupName) VALUES (N'Security Admin')",
            "INSERT INTO tblSecGroupMembers (GroupID, LoginID) VALUES (1, 1)",
            Lookup("Services", "EventService.exe", "TestEvent"), Lookup("Services", "TestEventPort", EventPort),
            Lookup("PrintConfig", "PrintHostIP", "127.0.0.1"), Lookup("PrintConfig", "PrintHostPort", PrintPort),
            Lookup("ExtAppConfig", "ExtAppHostIP", "127.0.0.1"), Lookup("ExtAppConfig", "ExtAppHostPort", ExtAppPort),
            Lookup("PrintConfig", "TmpDir", PrintDir)}) & vbLf)
        Dim psi As New ProcessStartInfo("bash", IO.Path.Combine(Root, "start.sh")) With {.UseShellExecute = False}
        psi.EnvironmentVariables("PORT") = Port.ToString()
        psi.EnvironmentVariables("DBPORT") = DBPort.ToString()
        psi.EnvironmentVariables("DB") = IO.Path.Combine(DataDir, "test.db")
        psi.EnvironmentVariables("SEED") = Seed
        Server = Process.Start(psi)
        Using c As New HttpClient With {.Timeout = TimeSpan.FromSeconds(120)}
            For i As Integer = 1 To 240
                Try
                    If c.GetAsync(BaseUrl & "AnnoucePanel.aspx").Result.IsSuccessStatusCode Then Return
                Catch ex As Exception
                End Try
                If Server.HasExited Then Exit For
                Threading.Thread.Sleep(500)
            Next
        End Using
        Dispose()
        Throw New Exception("the application did not start at " & BaseUrl)
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    Private Shared Function FreeUdpPort() As Integer
        Using u As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 0))
            Return CType(u.Client.LocalEndPoint, Net.IPEndPoint).Port
        End Using
    End Function

    Private Shared Function Lookup(Cat As String, Key As String, Value As Object) As String
        Return "INSERT INTO tblMainLookup (LookupCat, LookupKey, Description) VALUES (N'" & Cat & "', N'" & Key & "', N'" & CStr(Value) & "')"
    End Function

    ''' <summary>Runs SQL on the test database; Args are name/value pairs ("@x", value, …).</summary>
    Public Function Scalar(SQL As String, ParamArray Args() As Object) As Object
        Using cn As New SqlConnection(ConnStr), cmd As New SqlCommand(SQL, cn)
            For i As Integer = 0 To Args.Length - 2 Step 2
                cmd.Parameters.AddWithValue(CStr(Args(i)), If(Args(i + 1), DBNull.Value))
            Next
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>A client with its own cookies (and so its own ASP.NET session).</summary>
    Public Function NewClient() As WebClientSession
        Return New WebClientSession(BaseUrl)
    End Function

    ''' <summary>A client signed in through the sign-in stand-in as the given login (default: the administrator).</summary>
    Public Function SignedIn(Optional LoginName As String = "admin") As WebClientSession
        Dim s = NewClient()
        Dim r = s.Get("Security/Login.ashx?LoginName=" & Uri.EscapeDataString(LoginName))
        If Not r.IsSuccessStatusCode Then Throw New Exception("sign-in failed: " & s.LastBody)
        Return s
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Server.HasExited Then
            ' TERM, not KILL: start.sh then stops the servers it started.
            Process.Start("kill", "-TERM " & Server.Id).WaitForExit()
            Server.WaitForExit(30000)
        End If
        Try
            IO.Directory.Delete(DataDir, True)
        Catch ex As Exception
        End Try
    End Sub
End Class

<CollectionDefinition("App")>
Public Class AppCollection
    Implements ICollectionFixture(Of AppFixture)
End Class
