' Queues a request for an external file with a background service and then nudges that service
' over UDP. RequestExtAppFile first calls ServerIsAlive, which sends encrypted PING datagrams and
' waits for a reply that the DataArrival handler recognises. Only after a reply does it insert a
' job row into tblCRJobQueue, with the URL, session ID and output file, and call WakeServer to
' send an encrypted WAKEMON message. The iAck and bAck fields carry the ping state between
' ServerIsAlive and the handler. After Terminate closes the socket, the object can no longer send.
Imports System.Threading
Imports System.Web

Class clsExtAppFile
    Private iAck As Integer
    Private bAck As Boolean
    Private WithEvents UDP As UDPSock
    Private sSvcHostAddr As String
    Private iSvcHostPort As Integer
    Private DES As cTripleDES
    
    Friend Sub New(ByVal SvcHostAddr As String, ByVal SvcHostPort As Integer)
        sSvcHostAddr = SvcHostAddr
        iSvcHostPort = SvcHostPort
        UDP = New UDPSock(True, 0)
        DES = New cTripleDES("YOUR_DES_KEY", "YOUR_DES_SALT")
    End Sub

    Friend Sub Terminate()
        If UDP IsNot Nothing Then
            UDP.CloseSock()
            UDP = Nothing
        End If
        If DES IsNot Nothing Then
            DES = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns the new job ID. It returns 0, with a reason appended to ErrMsg, when the URL is
    ''' empty, the service does not answer, or the insert gives no positive identity.
    ''' </summary>
    Public Function RequestExtAppFile(ByVal URL As String, Optional ByVal OutputFile As String = "", Optional ByRef ErrMsg As String = "") As Integer
        Dim ipk As Integer
        Dim iRet As Integer

        If Len(URL) = 0 Then
            ErrMsg &= "Please specify URL to get external file from!"
        Else
            If ServerIsAlive() Then
                ipk = NZInt(ExecSQLScalarSvc("INSERT INTO tblCRJobQueue (ReportURL, SessionID, OutputFile) VALUES (" & SQLQuotes(URL, DBType.DBStringN) _
                    & ", " & SQLQuotes(HttpContext.Current.Session.SessionID, DBType.DBStringN) _
                    & ", " & SQLQuotes(OutputFile, DBType.DBStringN) & "); SELECT SCOPE_IDENTITY() AS JobID", 240, False), 0)
                If ipk > 0 Then
                    iRet = ipk
                    WakeServer()
                Else
                    ErrMsg &= "I'm sorry - an unidentified error occurred on sending in your external PDF request." _
                    & " Please check with support."
                End If
            Else
                ErrMsg &= "I'm sorry - could not send in your external file request as the server ExtFile service is not known to be running." _
                    & " Please check with support."
            End If
        End If

        Return iRet

    End Function

    Friend Sub WakeServer()
        Dim sData As String = "WAKEMON"
        sData = DES.EncryptToAlphaNum(sData)
        ModuleLog("Waking Crystal Server - " & sData, SeverityLvl.DebugInfo, False, False)
        UDP.UDP_Send(sSvcHostAddr, iSvcHostPort, sData)
    End Sub

    Friend Function ServerIsAlive() As Boolean

        ' The loop runs nine 250 ms rounds. Pings go out when iAck is 9, 6 and 3, so three pings
        ' are sent over about 2.25 seconds. The loop stops early once the handler sets bAck.
        iAck = 9
        bAck = False

        While iAck > 0 And Not bAck
            If (iAck Mod 3) = 0 Then
                UDP.UDP_Send(sSvcHostAddr, iSvcHostPort, DES.EncryptToAlphaNum("PING"))
            End If
            If Not bAck Then
                Thread.Sleep(250)
            End If
            iAck -= 1
        End While

        Return bAck

    End Function

    Private Sub UDP_DataArrival(Data As String, FromIPAddr As String, FromPort As Integer) Handles UDP.DataArrival
        ' Only the first character is checked, so any datagram starting with "T" counts as the
        ' acknowledgement.
        Select Case Left(Data, 1)
            Case "T"
                bAck = True
        End Select
    End Sub

End Class
