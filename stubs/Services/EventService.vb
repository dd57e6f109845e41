' Stand-in for the suite's event service (EventService.exe). Woken by a UDP datagram (BCBizSense sends "WAKE") on the port
' of tblMainLookup Services/<service name>Port, it acknowledges, then runs the queued asynchronous SQL of
' tblSvcEventsOnDemand2 (RunStatus Queued -> Running -> Completed/Error with RunDate, RunDateEnd, RetVal, RetMsg) and the
' pending imports.
Module EventService
    Public Sub Start()
        Dim Port As Integer
        Integer.TryParse(Setting("Services", Setting("Services", "EventService.exe", "") & "Port", ""), Port)
        If Port > 0 Then Listen(Port, Function(m) "ACK", Function(m) True, AddressOf RunQueue)
    End Sub

    Private Sub Exec(cn As SqlConnection, SQL As String, ParamArray P As Object())
        Using cmd As New SqlCommand(SQL, cn)
            For i As Integer = 0 To P.Length - 1 : cmd.Parameters.AddWithValue("@p" & i, If(P(i), DBNull.Value)) : Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' A result row with RetVal/RetMsg (or Success/RetMsg: 0 when successful, else 1) gives the request's result.
    Private Sub RunQueue()
        Using cn As New SqlConnection(ConnStr)
            cn.Open()
            Do
                Dim ID As Object, SQL As String
                Using cmd As New SqlCommand("SELECT TOP 1 RequestID, RunSQL FROM tblSvcEventsOnDemand2 WHERE RunStatus=@s ORDER BY CreatedDate", cn)
                    cmd.Parameters.AddWithValue("@s", "Queued")
                    Using r = cmd.ExecuteReader()
                        If Not r.Read() Then Exit Do
                        ID = r(0) : SQL = r(1).ToString()
                    End Using
                End Using
                Exec(cn, "UPDATE tblSvcEventsOnDemand2 SET RunStatus=@p1, RunDate=@p2 WHERE RequestID=@p0", ID, "Running", Now)
                Dim Status As String = "Completed", RetVal As Integer = 0, RetMsg As String = ""
                Try
                    Dim DS As New DataSet
                    Using da As New SqlDataAdapter(New SqlCommand(SQL, cn) With {.CommandTimeout = 0}) : da.Fill(DS) : End Using
                    If DS.Tables.Count > 0 AndAlso DS.Tables(0).Rows.Count > 0 Then
                        Dim row As DataRow = DS.Tables(0).Rows(0), C As DataColumnCollection = DS.Tables(0).Columns
                        If C.Contains("RetMsg") Then RetMsg = row("RetMsg").ToString()
                        If C.Contains("RetVal") AndAlso Not IsDBNull(row("RetVal")) Then RetVal = CInt(row("RetVal"))
                        If C.Contains("Success") AndAlso Not C.Contains("RetVal") Then RetVal = If(Not IsDBNull(row("Success")) AndAlso CBool(row("Success")), 0, 1)
                    End If
                Catch ex As Exception
                    Status = "Error" : RetMsg = ex.Message
                    RetVal = If(TypeOf ex Is SqlException, CType(ex, SqlException).Number, -1)
                End Try
                Exec(cn, "UPDATE tblSvcEventsOnDemand2 SET RunStatus=@p1, RunDateEnd=@p2, RetVal=@p3, RetMsg=@p4 WHERE RequestID=@p0", ID, Status, Now, RetVal, RetMsg)
            Loop
            Exec(cn, "EXEC dbo.spMain_ExecuteImportSP")
        End Using
    End Sub
End Module
