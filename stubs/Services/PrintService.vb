' Stand-in for the suite's print service. On the UDP port of PrintConfig/PrintHostPort it answers "PING" (UTF-16, as clsPrint
' sends it) with "PONG", and on "WAKE" turns each unprocessed tblPrintQueue row (its IncludePageHTML and InputHTMLText, or
' its InputURL fetched over HTTP, signed in through its ImpReqPage with its ImpKey where it has one) into a small PDF in the
' PrintConfig/TmpDir folder, setting OutputFile and ProcessedDate.
Module PrintService
    Public Sub Start()
        Listen(Setting("PrintConfig", "PrintHostPort", "10241"), Function(m) If(m = "PING", "PONG", Nothing), Function(m) m = "WAKE", AddressOf RunQueue)
    End Sub

    Private Sub RunQueue()
        For Each r As DataRow In Rows("SELECT PrintJobID, InputURL, InputHTMLText, IncludePageHTML, Landscape, ImpKey, ImpReqPage FROM tblPrintQueue WHERE ProcessedDate IS NULL").Rows
            Dim Html As String = r("InputHTMLText") & ""
            Dim Content() As Byte = If(Html = "", Fetch(r("InputURL") & "", , If(r("ImpKey") & "" = "", "", r("ImpReqPage") & "?ImpKey=" & r("ImpKey"))), Encoding.UTF8.GetBytes(r("IncludePageHTML") & Html))
            Done("tblPrintQueue", "PrintJobID", r(0), WritePdf("Print" & r(0), Content, Not IsDBNull(r("Landscape")) AndAlso CBool(r("Landscape"))))
        Next
    End Sub

    ' (The event and Crystal services listen the same way.) A listener thread answers each datagram with Reply (none for Nothing) and wakes the worker thread, which runs Work, when Wakes says so.
    Friend Sub Listen(ByVal Port As String, ByVal Reply As Func(Of String, String), ByVal Wakes As Func(Of String, Boolean), ByVal Work As Action)
        Dim u As New UdpClient(New IPEndPoint(IPAddress.Loopback, CInt(Port))), Wake As New Threading.AutoResetEvent(False)
        Dim Listener As New Threading.Thread(Sub()
                                                 Do
                                                     Dim ep As IPEndPoint = Nothing
                                                     Try
                                                         Dim m As String = Encoding.Unicode.GetString(u.Receive(ep)), a As String = Reply(m)
                                                         If a IsNot Nothing Then u.Send(Encoding.Unicode.GetBytes(a), a.Length * 2, ep)
                                                         If Wakes(m) Then Wake.Set()
                                                     Catch ex As SocketException
                                                     End Try
                                                 Loop
                                             End Sub) With {.IsBackground = True}
        Dim Worker As New Threading.Thread(Sub()
                                               Do
                                                   Wake.WaitOne()
                                                   Try
                                                       Work()
                                                   Catch ex As Exception
                                                       Console.WriteLine("service: " & ex.Message)
                                                   End Try
                                               Loop
                                           End Sub) With {.IsBackground = True}
        Listener.Start()
        Worker.Start()
    End Sub

    Friend Function Rows(ByVal SQL As String) As DataTable
        Using cn As New SqlConnection(ConnStr), cmd As New SqlCommand(SQL, cn)
            cn.Open()
            Rows = New DataTable
            Rows.Load(cmd.ExecuteReader())
        End Using
    End Function

    ' Within the session of Cookie, or of the session cookie that SignInUrl answers with.
    Friend Function Fetch(ByVal Url As String, Optional ByVal Cookie As String = "", Optional ByVal SignInUrl As String = "") As Byte()
        Try
            Using w As New WebClient
                If SignInUrl <> "" Then w.DownloadData(SignInUrl) : Cookie = Split(w.ResponseHeaders(HttpResponseHeader.SetCookie) & "", ";")(0)
                If Cookie <> "" Then w.Headers(HttpRequestHeader.Cookie) = Cookie
                Return w.DownloadData(Url)
            End Using
        Catch ex As Exception
            Console.WriteLine("print/Crystal service: " & Url & ": " & ex.Message)
            Return Nothing
        End Try
    End Function

    ' A PDF as it came, anything else as its text. The path is kept with a backslash before the file name, as the fetch
    ' pages take the name after the last one (the start command runs the application with MONO_IOMAP=all).
    Friend Function WritePdf(ByVal Name As String, ByVal Content() As Byte, ByVal Landscape As Boolean) As String
        If Content Is Nothing Then Return ""
        Dim Dir As String = Setting("PrintConfig", "TmpDir", IO.Path.GetTempPath()).TrimEnd("\"c, "/"c)
        If Encoding.ASCII.GetString(Content, 0, Math.Min(4, Content.Length)) <> "%PDF" Then
            Dim t As String = RegularExpressions.Regex.Replace(Encoding.UTF8.GetString(Content), "<(script|style|head)\b[\s\S]*?</\1>", "", RegularExpressions.RegexOptions.IgnoreCase)
            t = RegularExpressions.Regex.Replace(t, "<(br|/p|/div|/tr|/h\d|/li|/title)\b[^>]*>", vbLf, RegularExpressions.RegexOptions.IgnoreCase)
            t = WebUtility.HtmlDecode(RegularExpressions.Regex.Replace(RegularExpressions.Regex.Replace(t, "</t[dh]>", " "), "<[^>]*>", ""))
            Content = PdfText.Make(t.Split(ChrW(10)).Select(Function(l) l.Trim()).Where(Function(l) l <> ""), Landscape)
        End If
        IO.Directory.CreateDirectory(Dir)
        IO.File.WriteAllBytes(IO.Path.Combine(Dir, Name & ".pdf"), Content)
        Return Dir & "\" & Name & ".pdf"
    End Function

    Friend Sub Done(ByVal Table As String, ByVal Key As String, ByVal ID As Object, ByVal OutputFile As String)
        Using cn As New SqlConnection(ConnStr), cmd As New SqlCommand("UPDATE " & Table & " SET OutputFile=@f, ProcessedDate=@d WHERE " & Key & "=@i", cn)
            cmd.Parameters.AddWithValue("@f", OutputFile)
            cmd.Parameters.AddWithValue("@d", Now)
            cmd.Parameters.AddWithValue("@i", ID)
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
