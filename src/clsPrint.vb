' Queues print jobs for a separate print service and talks to that service over UDP. RequestPrint
' first checks the service with PrintServerIsAlive, which pings it and waits for UDP_DataArrival
' to flag a reply. It then inserts a row into tblPrintQueue and, if that succeeds, sends a wake-up
' datagram through WakeServer. The socket created in the constructor is shared by all of these and
' released by Terminate, so none of them may run after Terminate.
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports IGWebAppSecure

Friend Class clsPrint
    ''' <summary>
    ''' iAck counts down the polling steps of PrintServerIsAlive, and bAck is set by UDP_DataArrival
    ''' when the service answers; both are reset at the start of each check.
    ''' </summary>
    Private iAck As Integer, bAck As Boolean
    Private WithEvents UDP As UDPSock
    Private sSvcHostAddr As String
    Private iSvcHostPort As Integer

    Friend Sub New(ByVal SvcHostAddr As String, ByVal SvcHostPort As Integer)
        sSvcHostAddr = SvcHostAddr
        iSvcHostPort = SvcHostPort
        UDP = New UDPSock(True, 0)
    End Sub

    Friend Sub Terminate()
        If UDP IsNot Nothing Then
            UDP.CloseSock()
            UDP = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns the new job's identity, or 0 when validation, the liveness check or the insert
    ''' fails; messages are appended to ErrMsg, not written over it.
    ''' </summary>
    Friend Function RequestPrint(Optional ByVal InputURL As String = "", Optional ByRef InputHTMLText As String = "", Optional ByVal OutputFile As String = "", _
                    Optional ByVal PaperID As Integer = 7, Optional ByVal Landscape As Boolean = False, Optional ByVal PrintScale As Single = 100, _
                    Optional ByVal PrintTemplateID As String = "", Optional ByRef IncludePageHTML As String = "", Optional ByRef IncludeCSS As String = "", _
                    Optional ByVal Impersonate As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
        Dim JobID As Integer

        If Len(InputURL) = 0 And Len(InputHTMLText) = 0 Then
            ErrMsg = ErrMsg & "Please specify URL/HTMLText to print!"
        ElseIf PrintServerIsAlive() = False Then
            ErrMsg = ErrMsg & "I'm sorry - could not send in your print request as the server print service is not known to be running. Please check with support."
        Else
            Dim SqlCmd As SqlCommand
            Dim Cnn As New SqlClient.SqlConnection

            SqlCmd = New SqlCommand
            Try
                Dim sImpKey As String = String.Empty, sImpReqPage As String = String.Empty
                ' With Impersonate set, a key for the current login and the Impersonate page URL
                ' are stored with the job; otherwise both columns get empty strings.
                If Impersonate = True Then
                    sImpKey = GenImpersonationKey2(GetCurrentLoginID(), 120, "")
                    sImpReqPage = GetServerAppURL() & "/Security/Impersonate.aspx"
                End If

                If Len(InputHTMLText) = 0 Then
                    If InStr(InputURL, "https://") <> 1 And _
                    InStr(InputURL, "http://") <> 1 And _
                    InStr(InputURL, ":\") <> 2 And _
                    InStr(InputURL, "www.") <> 1 Then
                        If InStr(InputURL, "/") <> 1 Then
                            InputURL = GetServerAppURL() & "/" & InputURL
                        Else
                            InputURL = GetServerAppURL() & InputURL
                        End If
                    End If
                End If

                ' Columns and values must stay in the same order; Landscape is stored as 1 or 0,
                ' and Str always writes PrintScale with a period as decimal separator.
                Dim sFields As String = _
                    "SessionID, InputURL, PaperID, Landscape, PrintScale, TemplateID, ImpKey, ImpReqPage, " & _
                    "OutputFile"
                Dim sValues As String = _
                    SQLQuotes(System.Web.HttpContext.Current.Session.SessionID, DBType.DBStringN) & ", " & _
                    SQLQuotes(InputURL, DBType.DBStringN) & ", " & _
                    PaperID & ", " & IIf(Landscape = True, 1, 0) & ", " & Str(PrintScale) & ", " & _
                    SQLQuotes(PrintTemplateID, DBType.DBStringN) & ", " & _
                    SQLQuotes(sImpKey, DBType.DBStringN) & ", " & _
                    SQLQuotes(sImpReqPage, DBType.DBStringN) & ", " & _
                    SQLQuotes(OutputFile, DBType.DBStringN)
                ' Large text inputs are added only when non-empty, as NText parameters bound
                ' below, so each name here must match a parameter added there.
                If Len(InputHTMLText) > 0 Then
                    sFields = sFields & ", InputHTMLText"
                    sValues = sValues & ", @InputHTMLText"
                End If
                If Len(IncludePageHTML) > 0 Then
                    sFields = sFields & ", IncludePageHTML"
                    sValues = sValues & ", @IncludePageHTML"
                End If
                If Len(IncludeCSS) > 0 Then
                    sFields = sFields & ", IncludeCSS"
                    sValues = sValues & ", @IncludeCSS"
                End If

                Cnn = New SqlClient.SqlConnection(ConnStr)
                ' The batch selects SCOPE_IDENTITY after the insert, so ExecuteScalar yields the
                ' identity of the row just inserted.
                SqlCmd = New SqlClient.SqlCommand( _
                    "INSERT INTO tblPrintQueue (" & sFields & _
                    ") VALUES (" & sValues & ")" & _
                    "; SELECT SCOPE_IDENTITY() AS JobID", _
                    Cnn)
                If Len(InputHTMLText) > 0 Then
                    SqlCmd.Parameters.Add("@InputHTMLText", SqlDbType.NText)
                    SqlCmd.Parameters.Item("@InputHTMLText").Value = InputHTMLText
                End If
                If Len(IncludePageHTML) > 0 Then
                    SqlCmd.Parameters.Add("@IncludePageHTML", SqlDbType.NText)
                    SqlCmd.Parameters.Item("@IncludePageHTML").Value = IncludePageHTML
                End If
                If Len(IncludeCSS) > 0 Then
                    SqlCmd.Parameters.Add("@IncludeCSS", SqlDbType.NText)
                    SqlCmd.Parameters.Item("@IncludeCSS").Value = IncludeCSS
                End If

                Cnn.Open()
                JobID = SqlCmd.ExecuteScalar
            Catch ex As Exception
                JobID = 0

                ModuleLog(SqlCmd.CommandText & _
                    vbTab & "ErNo/Msg: " & Err.Number & "/" & Err.Description, _
                    SeverityLvl.ErrorNotify, False, False)
            Finally
                Cnn.Close()
                SqlCmd = Nothing
                Cnn = Nothing
            End Try

            If JobID > 0 Then
                WakeServer()
            Else
                ErrMsg = ErrMsg & "I'm sorry - an unidentified error occurred on sending in your print request. Please check with support."
            End If
        End If

        Return JobID
    End Function

    Friend Sub WakeServer()
        UDP.UDP_Send(sSvcHostAddr, iSvcHostPort, "WAKE")
    End Sub

    ''' <summary>
    ''' Sends PING when the count is 9, 6 and 3 and sleeps 250 ms per step while no reply has come,
    ''' so it gives up after nine steps, about 2.25 seconds, and returns True as soon as bAck is
    ''' set.
    ''' </summary>
    Friend Function PrintServerIsAlive() As Boolean
        iAck = 9 : bAck = False
        While iAck > 0 And bAck = False
            If iAck Mod 3 = 0 Then UDP.UDP_Send(sSvcHostAddr, iSvcHostPort, "PING")
            If bAck = False Then Thread.Sleep(250)
            iAck -= 1
        End While

        Return bAck
    End Function

    Private Sub UDP_DataArrival(ByVal Data As String, ByVal FromIPAddr As String, ByVal FromPort As Integer) _
    Handles UDP.DataArrival
        ' Replies starting with P, T or W count as an acknowledgement; any other datagram is
        ' ignored.
        Select Case Left(Data, 1)
            Case "P", "T", "W"
                bAck = True
        End Select
    End Sub
End Class
