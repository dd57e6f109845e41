Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Configuration
Imports System.Drawing
Imports System
Imports System.Web
Imports System.Reflection
Imports iControls
Imports JsonFx.Json
Imports PdfSharp.Pdf
Imports PdfSharp
Imports PdfSharp.Drawing
Imports SyveVex.modLogging

Module modData

  '  Page 68 - SQLSecurity Notes on SQLQuotes function
  ' these two functions are used to protect against sql injection attacks

  Friend Function SQLSingleQuote(ByVal str As String) As String
    Return Replace(str, "'", "''")
  End Function

  ''' <summary>
  ''' Selects the branch of SQLQuotes that formats a value; several members share one branch, and
  ''' DBBoolean, DBBit and DBTime match no Case there, so their text is returned unchanged.
  ''' </summary>
  Public Enum DBType As Integer
    DBString
    DBStringN
    DBInt
    DBShort
    DBBoolean
    DBBit
    DBSmallDateTime
    DBDateTime
    DBDateTime2
    DBDate
    DBNumeric
    DBTime
    DBBigInt
    DBDecimal
    DBDecimal2
    DBDecimal3
    DBFloat
    DBShortDateTime
    DBGuid
  End Enum

  ''' <summary>
  ''' Returns a fragment ready to be concatenated into SQL text: numbers as they are, strings as
  ''' quoted literals, dates wrapped in CONVERT, and the bare word NULL when a numeric or date value
  ''' does not parse.
  ''' </summary>
  Friend Function SQLQuotes(ByVal str As String, ByVal dbtyp As DBType) As String

    Select Case dbtyp
      Case DBType.DBInt, DBType.DBShort, DBType.DBNumeric, DBType.DBBigInt, _
            DBType.DBDecimal, DBType.DBDecimal2, DBType.DBDecimal3, DBType.DBFloat
        ' A value that passes IsNumeric falls through to the final Return without quotes, so
        ' "12.5" comes back as 12.5; anything else is logged and replaced by NULL.
        If Not IsNumeric(str) Then
          Call ModuleLog("modDatabase.SQLQuotes(" & str & ", " & CStr(dbtyp) & ") Possible sqlinject", modLogging.SeverityLvl.ErrorNotify)
          Return "NULL"
        End If
      Case DBType.DBString, DBType.DBStringN, DBType.DBGuid
        ' A value whose trimmed text is exactly NULL becomes an empty string, so it is emitted as
        ' '' or N'' rather than as an SQL NULL.
        If Trim(str) = "NULL" Then
          str = ""
        End If
        ' Quotes are doubled before the wrapping quotes are added, and every semicolon is then
        ' removed, so a;b'c becomes 'ab''c'.
        str = Replace(str, "'", "''")
        str = "'" & Replace(str, ";", "") & "'"
        ' For DBStringN the literal gets an N prefix, giving for example N'abc'; the other string
        ' kinds keep the plain quoted form.
        If Not dbtyp = DBType.DBStringN Then
          If InStr(str, "N'") = 1 Then
            str = Mid(str, 2)
          End If
        Else
          If Not InStr(str, "N'") = 1 Then
            str = "N" & str
          End If
        End If
      Case DBType.DBDateTime, DBType.DBDateTime2, DBType.DBDate, DBType.DBSmallDateTime, DBType.DBShortDateTime
          ' All five date kinds are converted to datetime using GetStandardDateFmtForSQL; text
          ' that IsDate rejects becomes NULL without any log entry.
          If IsDate(str) Then
              str = "CONVERT(datetime,'" & GetStandardDateFmtForSQL(CDate(str)) & "')"
          Else : Return "NULL"
          End If
    End Select
    Return str

  End Function

  ''' <summary>
  ''' Looks up the item whose value equals the trimmed text and returns its position from the
  ''' control's Items collection; the result stays 0 when no Case matches the runtime type name.
  ''' </summary>
  Friend Function getComboIndex(ByVal cmb As ComboBox, ByVal val As String) As Integer
    getComboIndex = 0
    Select Case val.GetType.ToString
      Case "System.Decimal"
        getComboIndex = cmb.Items.IndexOf(cmb.Items.FindByValue(LTrim(RTrim(CType(val, Decimal)))))
      Case "System.String"
        getComboIndex = cmb.Items.IndexOf(cmb.Items.FindByValue(Trim(val)))
      Case "System.Int64"
        getComboIndex = cmb.Items.IndexOf(cmb.Items.FindByValue(LTrim(RTrim(CType(val, Int64)))))
      Case "System.Int32"
        getComboIndex = cmb.Items.IndexOf(cmb.Items.FindByValue(LTrim(RTrim(CType(val, Int32)))))
    End Select
  End Function

  ''' <summary>
  ''' For a DropDownList, FindByValue returns Nothing when no item has that value, and
  ''' IndexOf(Nothing) then gives -1, so callers can see -1 as well as a real index.
  ''' </summary>
  Friend Function getComboIndex(ByVal Cmb As WebControls.DropDownList, ByVal Val As String) As Integer
    getComboIndex = 0
    Select Case Val.GetType.ToString
      Case "System.Decimal"
        getComboIndex = Cmb.Items.IndexOf(Cmb.Items.FindByValue(LTrim(RTrim(CType(Val, Decimal)))))
      Case "System.String"
        getComboIndex = Cmb.Items.IndexOf(Cmb.Items.FindByValue(Trim(Val)))
      Case "System.Int64"
        getComboIndex = Cmb.Items.IndexOf(Cmb.Items.FindByValue(LTrim(RTrim(CType(Val, Int64)))))
      Case "System.Int32"
        getComboIndex = Cmb.Items.IndexOf(Cmb.Items.FindByValue(LTrim(RTrim(CType(Val, Int32)))))
    End Select
  End Function

#Region "   Exec SQL Set Functions   "
  ''' <summary>
  ''' Read once when the module initialises; if the AppConnectionString entry is missing, reading
  ''' ConnectionString throws at that point. GetDBLoginDetails parses this same string.
  ''' </summary>
  Friend ConnStr As String = ConfigurationManager.ConnectionStrings.Item("AppConnectionString").ConnectionString
  ''' <summary>
  ''' ReturnType 1 runs ExecSQLDR into DT, 2 runs ExecSQLScalar and 3 runs ExecSQLGetMaxID. Failures
  ''' return a one-row table named tblIs whose single column Is holds the error text instead of
  ''' data.
  ''' </summary>
  Friend Function ConnectToDBAndExec(ByVal SQLStr As String, _
     Optional ByVal ReturnType As Integer = 1, _
     Optional ByRef Dr As DataRow = Nothing, Optional ByVal WhereCondition As String = "") As DataTable
    'Connect to standard app database and perform select query or returns 'tblIs' table with error description
    '  ReturnType of 1 is default DS return
    Dim DT As DataTable
    Dim ErrMsg As String
    Dim ErrNum As Integer

    Select Case ReturnType
      Case 3
        DT = ExecSQLGetMaxID()
      Case 2
        ' A nonzero result is treated as an error; on success DT is never assigned, so the caller
        ' receives Nothing.
        ErrNum = ExecSQLScalar(SQLStr, ErrMsg)
        If ErrNum Then
          DT = New DataTable("tblIs")
          DT.Columns.Add("Is")
          DT.Rows.Add()
          DT.Rows(0).Item("Is") = SQLStr & " Err " & ErrNum & ": " & ErrMsg
          Return DT
        End If
      Case 1
        ' A return of zero or less counts as failure, so the caller gets the tblIs error table in
        ' place of the filled DT.
        ErrNum = ExecSQLDR(SQLStr, DT, 99999999, False, ErrMsg)
        If ErrNum <= 0 Then
          DT = New DataTable("tblIs")
          DT.Columns.Add("Is")
          DT.Rows.Add()
          DT.Rows(0).Item("Is") = "Err " & ErrNum & ": " & ErrMsg & ": " & vbNewLine & SQLStr
          Return DT
        End If
      ' Any other ReturnType leaves DT unassigned, and Nothing is returned.
      Case Else
    End Select

    Return DT
  End Function


#End Region

#Region "  BUG DETECTOR  "
  ''' <summary>
  ''' Writes the routine name and message at DebugInfo level; if logging itself fails, the error
  ''' jumps to the exit label instead of reaching the caller, and the function value is never set.
  ''' </summary>
  Friend Function SubRoutineBugDetector(ByVal SubStr As String, ByVal eMsg As String) As String
    On Error GoTo tryagain
    Call ModuleLog("SubRoutineBugDetector Sub:" & SubStr & "  Error:" & eMsg, modLogging.SeverityLvl.DebugInfo)
tryagain:
    Exit Function
  End Function
#End Region

End Module
