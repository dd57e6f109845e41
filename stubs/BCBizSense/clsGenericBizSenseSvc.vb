' Stand-in for BCBizSense's clsGenericBizSenseSvc (wakes a suite Windows service). Settings in tblMainLookup:
' LookupCat 'Services', LookupKey = exe name -> Description = service name; LookupKey '<service name>Port' -> UDP port.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Net.Sockets

Namespace BCBizSense

  Public Class clsGenericBizSenseSvc
    Private ReadOnly _Host As String, _Port As Integer

    Private Shared Function GetSetting(ByVal Key As String) As String
      Using cn As New SqlConnection(ConfigurationManager.ConnectionStrings("AppConnectionString").ConnectionString), _
            cmd As New SqlCommand("SELECT Description FROM tblMainLookup WHERE LookupCat=N'Services' AND LookupKey=@k", cn)
        cmd.Parameters.AddWithValue("@k", Key)
        cn.Open()
        Dim v As Object = cmd.ExecuteScalar()
        Return If(v Is Nothing OrElse IsDBNull(v), "", CStr(v))
      End Using
    End Function

    Public Shared Function GetServiceName(ByVal ExeName As String) As String
      Return GetSetting(ExeName)
    End Function

    Public Sub New(ByVal ServiceName As String, ByVal HostAddr As String)
      _Host = HostAddr
      Integer.TryParse(GetSetting(ServiceName & "Port"), _Port)
    End Sub

    Private Function Send(ByVal TimeoutMs As Integer) As Boolean
      If _Port <= 0 Then Return False
      Using u As New UdpClient()
        u.Connect(_Host, _Port)
        u.Send(Text.Encoding.ASCII.GetBytes("WAKE"), 4)
        If TimeoutMs <= 0 Then Return True
        u.Client.ReceiveTimeout = TimeoutMs
        Try
          Dim ep As Net.IPEndPoint = Nothing
          Return u.Receive(ep).Length >= 0
        Catch ex As SocketException
          Return False
        End Try
      End Using
    End Function

    Public Function WakeService() As Boolean
      Return Send(0)
    End Function

    Public Function WakeService_WaitForAck(ByVal TimeoutMs As Integer) As Boolean
      Return Send(TimeoutMs)
    End Function
  End Class

End Namespace
