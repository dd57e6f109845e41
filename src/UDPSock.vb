Imports System.Net
Imports System.Net.Sockets

Imports SyveVex.modLogging
Imports SyveVex.modMain
''' <summary>
''' Wraps one IPv4 datagram socket. Text is sent and received as UTF-16 bytes, and when listening,
''' each received datagram raises DataArrival.
''' </summary>
Public Class UDPSock
    Public Event DataArrival(ByVal Data As String, ByVal FromIPAddr As String, ByVal FromPort As Integer)
    Public Event SocketError(ByVal ErrMsg As String)

    ''' <summary>
    ''' Set by CloseSock so exceptions from the pending receive after shutdown are not raised as
    ''' SocketError.
    ''' </summary>
    Private Closing As Boolean
    Private PData As PerIOData
    Private EP As IPEndPoint
    Private recvEP As IPEndPoint

    ''' <summary>
    ''' ListenPort defaults to 0 through Nothing. Only when Listen is True is the socket bound and
    ''' the first receive started, and ReceiveCallBack keeps it going after that.
    ''' </summary>
    Public Sub New(Optional ByVal Listen As Boolean = False, Optional ByVal ListenPort As Integer = Nothing)
        PData = New PerIOData
        PData.Sock = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.IP)
        Try : PData.Sock.SetSocketOption(SocketOptionLevel.Udp, SocketOptionName.Debug, 1) : Catch ex As SocketException : End Try ' Mono: no such option at the UDP level

        If Listen Then
            ' Bind the ServerSock to Endpoint
            ' to allow the Remote Host to find us..
            EP = New IPEndPoint(IPAddress.Any, ListenPort)
            recvEP = New IPEndPoint(IPAddress.Any, ListenPort)
            PData.Sock.Bind(New IPEndPoint(IPAddress.Any, ListenPort))

            PData.Sock.BeginReceiveFrom(PData.Buffer, 0, PData.Buffer.Length, 0, EP, AddressOf ReceiveCallBack, PData)
        End If
    End Sub

    Public Sub UDP_Send(ByVal Host As String, ByVal Port As Integer, ByVal Data As String)
        modMain.ModuleLog("zzz UDP.UDP_Send Host:" & Host & ", Port:" & CStr(Port) & ", Data:" & Data, SeverityLvl.ErrorNotify, False, False)

        Dim SendEP As IPEndPoint
        Dim HostIPA As IPAddress = Nothing
        ' If Host is not a literal address, the first IPv4 address from DNS is used. If none is
        ' found, HostIPA stays Nothing and the IPEndPoint constructor throws.
        If Not IPAddress.TryParse(Host, HostIPA) Then
            Dim adrs() As IPAddress = Dns.GetHostEntry(Host).AddressList
            Dim adr As IPAddress
            For Each adr In adrs
                'We only use IPv4 addresses, the others are used for IPv6 so break here
                If adr.AddressFamily = AddressFamily.InterNetwork Then
                    HostIPA = adr
                    Exit For
                End If
            Next
        End If

        SendEP = New IPEndPoint(HostIPA, Port)

        ' Encoding.Unicode matches the decoding in ReceiveCallBack. For example "Hi" becomes 4
        ' bytes.
        Dim buff As Byte() = System.Text.Encoding.Unicode.GetBytes(Data)

        PData.Sock.SendTo(buff, SendEP)

        SendEP = Nothing
    End Sub

    Private Sub ReceiveCallBack(ByVal ar As IAsyncResult)

        ' This is the same PerIOData object as PData, so resizing RecvData.Buffer also resizes
        ' PData.Buffer.
        Dim RecvData As PerIOData = CType(ar.AsyncState, PerIOData)

        Dim received As Integer

        Try
            received = RecvData.Sock.EndReceiveFrom(ar, recvEP)
            If received > 0 Then

                ' Trimming the buffer to the byte count makes GetString decode only this datagram.
                ' For example 6 received bytes decode to 3 characters.
                ReDim Preserve RecvData.Buffer(received - 1)
                RaiseEvent DataArrival(System.Text.Encoding.Unicode.GetString(RecvData.Buffer), recvEP.Address.ToString, recvEP.Port)

            End If

        Catch ex As Exception
            If Not Closing Then
                RaiseEvent SocketError(ex.ToString)
            End If
        End Try

        ' Restores the full 1024-byte buffer. Without it the next receive would use the trimmed
        ' array and could take no more bytes than the last datagram.
        ReDim RecvData.Buffer(PerIOData.BufferSize - 1)

        'Begin the next receive
        Try
            ' After CloseSock, PData is Nothing and this call throws. Closing keeps that exception
            ' from being raised as SocketError.
            PData.Sock.BeginReceiveFrom(PData.Buffer, 0, PData.Buffer.Length, Nothing, EP, AddressOf ReceiveCallBack, PData)
        Catch ex As Exception
            If Not Closing Then
                RaiseEvent SocketError(ex.ToString)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Resume Next lets each shutdown step run even when an earlier one fails, for example Shutdown
    ''' on a socket that never connected.
    ''' </summary>
    Public Sub CloseSock()
        On Error GoTo Err_Handler

        Closing = True

        recvEP = Nothing
        EP = Nothing

        If Not PData Is Nothing Then
            PData.Sock.Shutdown(SocketShutdown.Both)
            PData.Sock.Close()
            PData.Sock = Nothing
            PData = Nothing
        End If
        Exit Sub
Err_Handler:
        Resume Next
    End Sub

End Class

''' <summary>
''' Holds the socket and receive buffer, and is passed as the async state so the callback gets both
''' back.
''' </summary>
Friend Class PerIOData
    Public Const BufferSize As Integer = 1024
    Public Buffer() As Byte
    Public Sock As Socket

    Public Sub New()
        ReDim Buffer(BufferSize - 1)
    End Sub
End Class
