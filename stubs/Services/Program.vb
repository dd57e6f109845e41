' Stand-in for the suite's Windows services (event, print, Crystal external-file): one console program, run with mono,
' that reaches the database through SqlClient like the real services. Each service listens on the UDP port its
' settings in tblMainLookup name. Usage: Services.exe --connection "<connection string>"
Module Program
    Public ConnStr As String

    Sub Main(ByVal args As String())
        ConnStr = args(Array.IndexOf(args, "--connection") + 1)
        EventService.Start()
        PrintService.Start()
        CrystalService.Start()
        Console.WriteLine("services started")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>A tblMainLookup setting, or the default.</summary>
    Public Function Setting(ByVal Cat As String, ByVal Key As String, ByVal DefaultValue As String) As String
        Using cn As New SqlConnection(ConnStr), cmd As New SqlCommand("SELECT Description FROM tblMainLookup WHERE LookupCat=@c AND LookupKey=@k", cn)
            cmd.Parameters.AddWithValue("@c", Cat)
            cmd.Parameters.AddWithValue("@k", Key)
            cn.Open()
            Dim v = cmd.ExecuteScalar()
            Return If(v Is Nothing OrElse IsDBNull(v) OrElse CStr(v) = "", DefaultValue, CStr(v))
        End Using
    End Function
End Module
