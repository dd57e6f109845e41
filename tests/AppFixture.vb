''' <summary>
''' Starts the application the way its users do (start.sh: nginx in front of fastcgi-mono-server4) on a free port,
''' and stops what it started by PID when the tests are done.
''' </summary>
Public Class AppFixture
    Implements IDisposable

    Public ReadOnly BaseUrl As String
    Private ReadOnly Server As Process

    Public Sub New()
        Dim Root As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        Dim Port As Integer = FreePort()
        BaseUrl = "http://127.0.0.1:" & Port & "/"
        Dim psi As New ProcessStartInfo("bash", IO.Path.Combine(Root, "start.sh")) With {.UseShellExecute = False}
        psi.EnvironmentVariables("PORT") = Port.ToString()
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

    ''' <summary>A client with its own cookies (and so its own ASP.NET session).</summary>
    Public Function NewClient() As WebClientSession
        Return New WebClientSession(BaseUrl)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Server.HasExited Then
            ' TERM, not KILL: start.sh then stops nginx and the Mono server it started.
            Process.Start("kill", "-TERM " & Server.Id).WaitForExit()
            Server.WaitForExit(30000)
        End If
    End Sub
End Class

<CollectionDefinition("App")>
Public Class AppCollection
    Implements ICollectionFixture(Of AppFixture)
End Class
