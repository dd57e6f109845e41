Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Records log lines in tblMainLogs and in a daily text file, choosing the targets by severity, by
''' the caller's flags and by whether the database write succeeded. Log reads the current login ID,
''' while LogDir and _DebugLvl are module-wide settings shared by every caller.
''' </summary>
Public Module modLogging

  ''' <summary>
  ''' Levels at or above ErrorLogOnly (10) always reach the text file.
  ''' </summary>
  Public Enum SeverityLvl As Integer
    InfoOnly = 0
    DebugInfo = 5
    ErrorLogOnly = 10
    ErrorNotify = 15
    ErrorNotifyUrgent = 20
  End Enum

  ''' <summary>
  ''' When empty, Log falls back to the LogPath application setting.
  ''' </summary>
  Public LogDir As String = ""
  Public _DebugLvl As Integer = 0
  ''' <summary>
  ''' Serialises appends from concurrent requests to the same daily file.
  ''' </summary>
  Private ReadOnly _FileLock As New Object

  ' Debug info is written only when _DebugLvl > 0. Text file: errors, or when forced. tblMainLogs: unless told not to;
  ' when that write fails the line and the failure go to the text file instead (never back through Log).
  Public Sub Log(ByVal LogModuleCategory As String, ByVal LogData As String, ByVal NotifySeverityLevel As SeverityLvl, _
      Optional ByVal ForceLogToTxtFile As Boolean = False, Optional ByVal ForceDoNotLogToDB As Boolean = False)
    If NotifySeverityLevel = SeverityLvl.DebugInfo AndAlso _DebugLvl <= 0 Then Exit Sub
    Dim LogBy As Integer = 0, DBErr As String = ""
    Try
      ' If the login cannot be read, LogBy stays 0 and logging still proceeds.
      LogBy = IGWebAppSecure.Main.GetCurrentLoginID()
    Catch
    End Try
    If Not ForceDoNotLogToDB Then
      Try
        Using cn As New SqlConnection(ConnStr), cmd As New SqlCommand( _
            "INSERT INTO tblMainLogs (LogDate, LogBy, LogModuleCategory, Details, NotifySeverityLvl) VALUES (@d, @b, @c, @t, @s)", cn)
          cmd.Parameters.AddWithValue("@d", Now)
          cmd.Parameters.AddWithValue("@b", LogBy)
          cmd.Parameters.AddWithValue("@c", If(LogModuleCategory, ""))
          cmd.Parameters.AddWithValue("@t", If(LogData, ""))
          cmd.Parameters.AddWithValue("@s", CInt(NotifySeverityLevel))
          cn.Open()
          cmd.ExecuteNonQuery()
        End Using
      Catch ex As Exception
        ' The failure text is appended to the entry, and it also forces the text-file write below.
        DBErr = " [tblMainLogs write failed: " & ex.Message & "]"
      End Try
    End If
    If ForceLogToTxtFile OrElse NotifySeverityLevel >= SeverityLvl.ErrorLogOnly OrElse Len(DBErr) > 0 Then
      Try
        Dim Dir As String = If(Len(LogDir) > 0, LogDir, System.Configuration.ConfigurationManager.AppSettings("LogPath"))
        Directory.CreateDirectory(Dir)
        SyncLock _FileLock
          ' One file per day, named Log plus yyyyMMdd. Fields are tab-separated, and runs of line
          ' breaks with their surrounding spaces collapse to one space so each entry stays on one
          ' line.
          File.AppendAllText(Path.Combine(Dir, "Log" & Format(Now, "yyyyMMdd") & ".txt"), _
            Format(Now, "yyyy-MM-dd HH:mm:ss") & vbTab & LogModuleCategory & vbTab & NotifySeverityLevel.ToString() & vbTab & _
            LogBy & vbTab & Regex.Replace(LogData & DBErr, "\s*[\r\n]+\s*", " ") & vbCrLf)
        End SyncLock
      Catch
      End Try
    End If
  End Sub

End Module
