Imports System.Web
Imports System.Web.UI
Imports BCBizSense
Imports iKnowledgeBase
Imports iContact
Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO
Imports iControls
Imports GenericParsing
Imports System.Text.RegularExpressions
Imports SyveVex.modLogging
Imports System.Globalization

Public Module modMain
  ' Module to contain objects in ZenmeRia Main Dept.

  Friend FetchPrintURL As String = GetLookupValue("PrintConfig", "FetchPrintURL", "", False)
  Friend FetchExtAppURL As String = GetLookupValue("PrintConfig", "FetchExtPDFURL", "", False)
  Friend ServerAppPathURL As String = GetLookupValue("PrintConfig", "ServerAppPathURL", "", False)
  Friend DontChkSession As Boolean = GetFetchDontChkSession()

  ''' <summary>
  ''' Sets the log directory first so that any logging during the lookups that follow uses it, then
  ''' reloads every cached setting. If a step fails, the settings after it keep their previous
  ''' values, the error text is appended to ErrMsg rather than replacing it, and False is returned.
  ''' </summary>
  Public Function InitModule(Optional ByRef ErrMsg As String = "") As Boolean
    On Error GoTo ErrorHandler

    modLogging.LogDir = System.Configuration.ConfigurationManager.AppSettings("LogPath")

    FetchPrintURL = GetLookupValue("PrintConfig", "FetchPrintURL", "", False)
    FetchExtAppURL = GetLookupValue("PrintConfig", "FetchExtPDFURL", "", False)
    ServerAppPathURL = GetLookupValue("PrintConfig", "ServerAppPathURL", "", False)
    DontChkSession = GetFetchDontChkSession()
    CrystalReportsRootDir = GetCrystalReportsRootDir()
    PrintLogDir = GetPrintTmpDir()
    PrintHostAddr = GetHostAddr()
    PrintHostPort = GetHostPort()
    ExtAppHostAddr = GetExtAppHostAddr()
    ExtAppHostPort = GetExtAppHostPort()
    _DebugLvl = GetDebugLvl()

    Return True
ErrorHandler:
    ErrMsg &= "BCMain InitModule Err " & Err.Number & ": " & Err.Description
    Return False
  End Function

  ''' <summary>
  ''' Creates a new cTripleDES for each call; AlphaNumDecrypt must be given the same Key and IV to
  ''' recover the text.
  ''' </summary>
  Public Function AlphaNumEncrypt(ByVal Data As String, ByVal Key As String, ByVal IV As String) As String
    Dim objSecurity As New cTripleDES(Key, IV)
    AlphaNumEncrypt = objSecurity.EncryptToAlphaNum(Data)
    objSecurity = Nothing
  End Function

  Public Function AlphaNumDecrypt(ByVal Data As String, ByVal Key As String, ByVal IV As String) As String
    Dim objSecurity As New cTripleDES(Key, IV)
    AlphaNumDecrypt = objSecurity.DecryptFrAlphaNum(Data)
    objSecurity = Nothing
  End Function

  ''' <summary>
  ''' No key is passed in; RSAEncryption supplies its own key, and AlphaNumDecryptRSA reverses this
  ''' Base64 output.
  ''' </summary>
  Public Function AlphaNumEncryptRSA(ByVal Data As String) As String
    Return RSAEncryption.RSA_EncryptToBase64(Data)
  End Function

  Public Function AlphaNumDecryptRSA(ByVal Data As String) As String
    Return RSAEncryption.RSA_DecryptToUnicodeStr(Data)
  End Function


#Region " PRE BCBIZ 2 "
  ''' <summary>
  ''' Looks up the service name under EventService.exe and falls back to EventModule.exe. It then
  ''' wakes that service on the local machine and waits up to 3000 for the acknowledgement. It
  ''' returns False when no name is found or an error occurs.
  ''' </summary>
  Friend Function WakeEventSvc() As Boolean
    On Error GoTo ErrorHandler
    Dim ret As Boolean
    Dim EventSvcName As String
    EventSvcName = clsGenericBizSenseSvc.GetServiceName("EventService.exe")
    If Len(EventSvcName) <= 0 Then EventSvcName = clsGenericBizSenseSvc.GetServiceName("EventModule.exe")
    If Len(EventSvcName) > 0 Then
      Dim objSvc As New clsGenericBizSenseSvc(EventSvcName, "127.0.0.1")
      ret = objSvc.WakeService_WaitForAck(3000)
      objSvc = Nothing
    Else
      Call ModuleLog("modMain._WakeEventSvc Could not locate service settings to wake service.", _
        modLogging.SeverityLvl.ErrorNotify)
    End If
    Return ret
ErrorHandler:
    Call ModuleLog("modMain._WakeEventSvc Err " & Err.Number & ": " & Err.Description, modLogging.SeverityLvl.ErrorNotify)
    Return False
  End Function

  ''' <summary>
  ''' Replacement runs only up to the smaller of the two upper bounds, so surplus tokens or contents
  ''' are ignored. Replacements are applied in array order, so text inserted for an earlier token
  ''' can be matched by a later one. On error, Content keeps whatever replacements were already
  ''' made.
  ''' </summary>
  Public Sub Content_ProcessTokens(ByRef Content As String, _
      ByRef Tokens() As String, ByRef TokenContent() As String)
    'Replaces given tokens in HTML Content with supplied Content. Tokens and TokenContent array
    '  index must correlate
    On Error GoTo ErrorHandler
    Dim i, j As Integer

    If Tokens Is Nothing Or TokenContent Is Nothing Then Exit Sub

    j = UBound(Tokens)
    If UBound(TokenContent) < j Then j = UBound(TokenContent)
    For i = 0 To j
        Content = Replace(Content, Tokens(i), TokenContent(i))
    Next i
    Exit Sub

ErrorHandler:
    Call ModuleLog("SyveVex modMain.Content_ProcessTokens() Err " & Err.Number & ": " & Err.Description, modLogging.SeverityLvl.ErrorNotify)
  End Sub

  ''' <summary>
  ''' A name without ":\" is taken as a template name under the application's _NoWebAccess\Templates
  ''' folder. For example, Invoice.htm resolves to that folder plus Invoice.htm. A missing or empty
  ''' file yields "" with ErrMsg set. The prepend and append text is added before token replacement,
  ''' so tokens inside it are replaced too.
  ''' </summary>
  Public Function GetFileTextAndProcessTokens(ByVal Filename As String, _
      ByRef Tokens() As String, ByRef TokenContent() As String, _
      Optional ByRef PrePendContent As String = "", Optional ByRef AppendContent As String = "", _
      Optional ByRef ErrMsg As String = "") As String
    'Reads the given filename text and replaces given tokens in HTML Content with supplied Content.
    '  Tokens and TokenContent array index must correlate
    On Error GoTo ErrorHandler
    Dim Content As String = String.Empty
    Dim _StreamReader As StreamReader = Nothing

    If InStr(Filename, ":\") <= 0 Then
      Dim AppPhysPath As String
      AppPhysPath = HttpContext.Current.Request.PhysicalApplicationPath
      If Not AppPhysPath.EndsWith("\") Then AppPhysPath = AppPhysPath & "\"
      Filename = AppPhysPath & "_NoWebAccess\Templates\" & Filename
    End If

    If System.IO.File.Exists(Filename) Then
      _StreamReader = New StreamReader(Filename)
      Content = _StreamReader.ReadToEnd()
      _StreamReader.Close()
    End If
    If Len(Content) = 0 Then
      ErrMsg = "SyveVex modMain.GetFileTextAndProcessTokens() Err: Cannot find template file/file is empty, path> " & Filename
      Call ModuleLog(ErrMsg, modLogging.SeverityLvl.ErrorNotify)
      Return ""
    End If

    Content = PrePendContent & Content & AppendContent
    If Not Tokens Is Nothing And Not TokenContent Is Nothing Then
      Content_ProcessTokens(Content, Tokens, TokenContent)
    End If

    Return Content
ErrorHandler:
    ErrMsg = "SyveVex modMain.GetFileTextAndProcessTokens() Err " & Err.Number & ": " & Err.Description
    Call ModuleLog(ErrMsg, modLogging.SeverityLvl.ErrorNotify)
    Return ""
  End Function

  ''' <summary>
  ''' Finds the last MatchBack at or before StartPosBack, case-insensitively, then walks backwards
  ''' counting nested pairs until its own MatchFront is reached. Example with "a[b[c]d]e" and
  ''' brackets: the back bracket is at 8 and the depth goes 2, 1, 0, ending on the front bracket at
  ''' 2. Top becomes "a", Chunk "b[c]d", Bottom "e", and the result is 2.
  ''' </summary>
  Public Function ExtractChunk(ByRef Text As String, ByVal MatchFront As String, _
      ByVal MatchBack As String, ByRef Top As String, ByRef Chunk As String, ByRef Bottom As String, _
      Optional ByVal StartPosBack As Integer = -1) As Integer
    '   NOTE: We only support limited paired screening (Try to match sequence, assume as many MatchFront,MatchBacks)
    Dim PosMatchFrnt As Integer
    Dim PosMatchBack As Integer
    Dim MatchIndx As Integer
    Dim IndexPos As Integer
    Dim iTmp As Integer

    ' A start position beyond the text falls back to -1, which makes InStrRev search from the end.
    If StartPosBack > Len(Text) Then StartPosBack = -1

    MatchIndx = 1
    PosMatchBack = InStrRev(Text, MatchBack, StartPosBack, CompareMethod.Text)
    IndexPos = PosMatchBack

    ' Each step moves to whichever delimiter lies nearer before IndexPos: a MatchBack deepens the
    ' count and a MatchFront reduces it. Stopping at IndexPos 1 keeps the InStrRev start position
    ' at 1 or more.
    Do Until (IndexPos <= 1)
      PosMatchFrnt = InStrRev(Text, MatchFront, IndexPos - 1, CompareMethod.Text)
      iTmp = InStrRev(Text, MatchBack, IndexPos - 1, CompareMethod.Text)
      If PosMatchFrnt < iTmp Then
        MatchIndx = MatchIndx + 1
        IndexPos = iTmp
      Else
        MatchIndx = MatchIndx - 1
        IndexPos = PosMatchFrnt
      End If
      If MatchIndx <= 0 Then Exit Do
    Loop

    ' Only a fully balanced match fills Top, Chunk and Bottom; otherwise they are left untouched
    ' and the function returns 0.
    If MatchIndx = 0 And PosMatchFrnt > 0 Then
      iTmp = Len(MatchFront)
      Top = Left(Text, PosMatchFrnt - 1)
      Chunk = Mid(Text, PosMatchFrnt + iTmp, PosMatchBack - PosMatchFrnt - iTmp)
      Bottom = Mid(Text, PosMatchBack + Len(MatchBack))
      ExtractChunk = PosMatchFrnt
    ElseIf PosMatchFrnt > 0 Then
      ' When MatchBack is absent, PosMatchFrnt stays 0, so nothing is logged and 0 is returned
      ' quietly.
      ModuleLog("ExtractChunk Error Looking for Match:" & MatchFront & ", " & MatchBack & _
          " in:" & vbNewLine & Text, modLogging.SeverityLvl.DebugInfo)
    End If
  End Function

  ''' <summary>
  ''' Short dates use the day without a leading zero, a two-digit month and a four-digit year,
  ''' separated by spaces instead of slashes; DTFI caches one instance of this format.
  ''' </summary>
  Friend Function GetDTFI() As System.Globalization.DateTimeFormatInfo
    Dim oDTFI As System.Globalization.DateTimeFormatInfo = New System.Globalization.DateTimeFormatInfo()
    oDTFI.DateSeparator = " "
    oDTFI.ShortDatePattern = "d MM yyyy"
    Return oDTFI
  End Function
  Friend DTFI As System.Globalization.DateTimeFormatInfo = GetDTFI()
  ''' <summary>
  ''' Filled only by InitModule, whereas the fields below query tblMainLookup as soon as the module
  ''' initialises.
  ''' </summary>
  Friend CrystalReportsRootDir As String = ""
  Friend PrintLogDir As String = GetPrintTmpDir()
  Friend PrintHostAddr As String = GetHostAddr()
  Friend PrintHostPort As String = GetHostPort()
  Friend ExtAppHostAddr As String = GetExtAppHostAddr()
  Friend ExtAppHostPort As String = GetExtAppHostPort()


  ''' <summary>
  ''' Formats the absolute value to two decimals, so the sign is dropped. Each digit's distance from
  ''' the decimal point then selects a ones, hundreds or tens word. For 1234.56 the output reads ONE
  ''' THOUSAND TWO HUNDRED THIRTY FOUR, then AND CENTS FIFTY SIX. A tens pair below 20 uses the teen
  ''' word and sets Skip so the following ones digit is not repeated.
  ''' </summary>
  Public Function NumberToText(ByVal Number As Decimal) As String
    Dim ret As String
    Dim DPpos As Integer
    Dim TensWord() As String
    Dim OnesWord() As String
    Dim ValStr As String
    Dim PowerWord() As String
    Dim i As Integer
    Dim Skip As Boolean

    ret = ""

    OnesWord = New String(19) {"", "ONE", "TWO", "THREE", "FOUR", "FIVE", "SIX", "SEVEN", "EIGHT", _
      "NINE", "TEN", "ELEVEN", "TWELVE", "THIRTEEN", "FOURTEEN", "FIFTEEN", _
      "SIXTEEN", "SEVENTEEN", "EIGHTEEN", "NINETEEN"}
    TensWord = New String(9) {"", "TEN", "TWENTY", "THIRTY", "FORTY", "FIFTY", "SIXTY", _
      "SEVENTY", "EIGHTY", "NINETY"}
    PowerWord = New String(5) {"", "THOUSAND", "MILLION", "BILLION", "TRILLION", "QUADRILLION"}

    ValStr = Format(System.Math.Abs(Number), "0.00")
    ' DPpos is the position of the decimal point, because "0.00" formatting always leaves exactly
    ' two digits after it; for "1234.56" it is 5.
    DPpos = Len(ValStr) - 2
    Skip = False

    For i = 1 To Len(ValStr)
      If (DPpos - i > 0) Or (DPpos - i < 0) Then
        If (DPpos - i - 1) Mod 3 = 0 Then
          If Skip Then
            Skip = False
          Else
            ret = ret & OnesWord(NZInt(Mid(ValStr, i, 1), 0)) & " "
          End If
          ' A scale word is added only when the three digits ending here are nonzero, so 1000234
          ' gets no THOUSAND; the index (DPpos - i - 1) / 3 gives 1 for thousands, 2 for millions,
          ' and so on.
          If (DPpos - i) > 0 And NZInt(Right(Left(ValStr, i), 3), 0) > 0 Then ret = ret & PowerWord((DPpos - i - 1) / 3) & " "
        ElseIf (DPpos - i) Mod 3 = 0 Then
          If NZInt(Mid(ValStr, i, 1), 0) > 0 Then _
              ret = ret & OnesWord(NZInt(Mid(ValStr, i, 1), 0)) & " HUNDRED "
        ElseIf (DPpos - i - 2) Mod 3 = 0 Then
          If NZInt(Mid(ValStr, i, 2), 0) < 20 Then
            Skip = True
            ret = ret & OnesWord(NZInt(Mid(ValStr, i, 2), 0)) & " "
          Else
            ret = ret & TensWord(NZInt(Mid(ValStr, i, 1), 0)) & " "
          End If
        End If
      Else
        ' At the decimal point, ZERO is written when the whole part is 0, and AND CENTS is added
        ' only when the cents are nonzero.
        ret = ret & IIf(NZInt(Microsoft.VisualBasic.Left(ValStr, DPpos - 1), -1) = 0, "ZERO ", "") & _
          IIf(NZInt(Mid(ValStr, DPpos + 1), 0) > 0, "AND CENTS ", "")
      End If
    Next

    Return ret
  End Function

  ''' <summary>
  ''' These export overloads simply pass their arguments to the matching modExport routine for a
  ''' DataTable or a DataSet; the text delimiter defaults to a tab.
  ''' </summary>
  Public Sub mSendTXT(ByVal DT As DataTable, ByVal Filename As String, Optional ByVal SendHeaderColNames As Boolean = True, Optional ByVal Delimiter As String = ControlChars.Tab)
    'Data is converted to TXT string and the correct response output stream set for returning a file
    Call modExport.SendTXT(DT, Filename, SendHeaderColNames, Delimiter)
  End Sub
  Public Sub mSendTXT(ByVal DS As DataSet, ByVal Filename As String, Optional ByVal SendHeaderColNames As Boolean = True, Optional ByVal Delimiter As String = ControlChars.Tab)
    'Data is converted to TXT string and the correct response output stream set for returning a file
    Call modExport.SendTXT(DS, Filename, SendHeaderColNames, Delimiter)
  End Sub


  Public Sub mSendCSV(ByVal DT As DataTable, ByVal Filename As String, Optional ByVal SendHeaderColNames As Boolean = True)
    'Data is converted to csv string and the correct response output stream set for returning a file
    Call modExport.SendCSV(DT, Filename, SendHeaderColNames)
  End Sub
  Public Sub mSendCSV(ByVal DS As DataSet, ByVal Filename As String, Optional ByVal SendHeaderColNames As Boolean = True)
    'Data is converted to csv string and the correct response output stream set for returning a file
    Call modExport.SendCSV(DS, Filename, SendHeaderColNames)
  End Sub

  Public Sub mSendXLSX(ByVal DT As DataTable, ByVal Filename As String)
    'Send spreadsheet back to browser
    Call modExport.SendXLSX(DT, Filename)
  End Sub
  Public Sub mSendXLSX(ByVal DS As DataSet, ByVal Filename As String)
    'Send spreadsheet back to browser
    Call modExport.SendXLSX(DS, Filename)
  End Sub

#End Region

#Region " JS Functions "
  ''' <summary>
  ''' Clears any buffered output and writes a script. The script can put ParentSubmitData into the
  ''' opener's hRefresh field and submit the opener's first form, can show Message in an alert, and
  ''' then closes the window.
  ''' </summary>
  Friend Sub CloseMe(Optional ByVal Message As String = "", Optional ByVal ParentSubmitData As String = "")
    Dim JScode As String = String.Empty

    HttpContext.Current.Response.Clear()
    If Len(ParentSubmitData) > 0 Then
      JScode = "if (window.opener && !window.opener.closed) {if (window.opener.document.getElementById('hRefresh') != null) {"
      ' Backslashes are escaped before quotes; in the reverse order, the backslash added before
      ' each quote would itself be doubled and the JavaScript string would end early.
      JScode = JScode & _
      "window.opener.document.getElementById('hRefresh').value='" & Replace(Replace(ParentSubmitData, "\", "\\"), "'", "\'") & "'; " & _
      "window.opener.document.forms[0].submit();}}"
    End If

    If Len(Message) > 0 Then
      JScode = IIf(Len(JScode) > 0, JScode & vbCrLf, "") & "alert('" & Replace(Replace(Message, "\", "\\"), "'", "\'") & "');"
    End If
    JScode = IIf(Len(JScode) > 0, JScode & vbCrLf, "") & "" & "self.close();"

    HttpContext.Current.Response.Write("<SCRIPT>" & JScode & "</SCRIPT>")
    ' CompleteRequest makes ASP.NET skip the remaining pipeline events and go to EndRequest; code
    ' after this call in the current handler still runs.
    HttpContext.Current.ApplicationInstance.CompleteRequest()
  End Sub
#End Region


  ''' <summary>
  ''' The WHERE clause is taken directly from the session's RecipientString, and ORDER BY NEWID
  ''' picks one random matching row. The shard text is HTML-encoded and wrapped in a DIV whose class
  ''' defaults to QuoteSize2. An empty string is returned when no row or no text is found.
  ''' </summary>
  Friend Function GetRandomShard() As String
    ' Get a random shard from the DB, must be used immediately (or saved)

    Dim dt As DataTable = Nothing
    Dim Content As String = ""

    Dim SelStr As String = "SELECT TOP 1 RandomShard, ShardCSS FROM tblMainRandomShard WHERE " & _
        HttpContext.Current.Session("RecipientString") & " ORDER By NEWID()"
    If ExecSQLDR(SelStr, dt, 240, False, "") > 0 Then
      Dim rshard As String = NZStr(dt.Rows.Item(0).Item("RandomShard"), "")
      If Len(rshard) > 0 Then
        Dim ShardCss As String = NZStr(dt.Rows.Item(0).Item("ShardCSS"), "")
        If Len(ShardCss) = 0 Then ShardCss = "QuoteSize2"
        Content = "<DIV class=""" & ShardCss & """>" & HttpUtility.HtmlEncode(rshard) & "</DIV>"
      End If
    End If
    dt = Nothing
    Return Content
  End Function

#Region " BizSense 2 Lookup function "
  ''' <summary>
  ''' Both keys are sent as N'' literals through SQLQuotes. An empty or NULL Description counts as
  ''' missing, so an entry stored as an empty string cannot be told apart from no entry. The default
  ''' is written back only when SaveToDB is set and the default is not empty.
  ''' </summary>
  Friend Function GetLookupValue(ByVal Category As String, ByVal Key As String, ByVal DefaultValue As String, ByVal SaveToDB As Boolean) As String
    Dim ret As String
    Dim SelStr As String
    SelStr = "SELECT Description FROM tblMainLookup WHERE (LookupCat=" & _
          SQLQuotes(Category, DBType.DBStringN) & ") AND (LookupKey=" & SQLQuotes(Key, DBType.DBStringN) & ")"
    ret = NZStr(ExecSQLScalar(SelStr, 240, False, ""), "")
    If Len(ret) <= 0 Then
      If SaveToDB And Len(DefaultValue) > 0 Then _
        Call SetLookupValue(Category, Key, DefaultValue)
      ret = DefaultValue
    End If
    Return ret
  End Function

  ''' <summary>
  ''' Category is matched with LIKE, so it may carry SQL wildcards; when saving a default, that same
  ''' pattern text is stored as the category name.
  ''' </summary>
  Friend Function GetLookupValueLIKE(ByVal Category As String, ByVal Key As String, ByVal DefaultValue As String, ByVal SaveToDB As Boolean) As String
    Dim ret As String
    Dim SelStr As String
    SelStr = "SELECT Description FROM tblMainLookup WHERE (LookupCat LIKE " & _
          SQLQuotes(Category, DBType.DBStringN) & ") AND (LookupKey=" & SQLQuotes(Key, DBType.DBStringN) & ")"
    ret = NZStr(ExecSQLScalar(SelStr, 240, False, ""), "")
    If Len(ret) <= 0 Then
      If SaveToDB And Len(DefaultValue) > 0 Then _
        Call SetLookupValue(Category, Key, DefaultValue)
      ret = DefaultValue
    End If
    Return ret
  End Function

  ''' <summary>
  ''' Tries an INSERT first and, if it raises an error, runs the UPDATE inside the CATCH block; True
  ''' means ExecSQLNonQuery reported more than zero rows.
  ''' </summary>
  Friend Function SetLookupValue(ByVal Category As String, ByVal Key As String, ByVal ValueToSet As String) As Boolean
    Dim SQL As String

    SQL = "BEGIN TRY INSERT INTO tblMainLookup (LookupCat, LookupKey, Description) VALUES (" & _
              SQLQuotes(Category, DBType.DBStringN) & "," & _
              SQLQuotes(Key, DBType.DBStringN) & "," & _
              SQLQuotes(ValueToSet, DBType.DBStringN) & "); END TRY " & _
          "BEGIN CATCH IF @@ROWCOUNT=0 " & _
              "UPDATE tblMainLookup SET Description=" & SQLQuotes(ValueToSet, DBType.DBStringN) & _
              " WHERE LookupCat=" & SQLQuotes(Category, DBType.DBStringN) & _
              " AND LookupKey=" & SQLQuotes(Key, DBType.DBStringN) & "; " & _
          "END CATCH;"
    Return (ExecSQLNonQuery(SQL, 240, False, "") > 0)
  End Function
#End Region

#Region " Config Settings "
  ''' <summary>
  ''' When no RootDir is stored, it is derived from the mapped application path plus
  ''' _NoWebAccess\CrystalReports and saved, so later calls read it from the table. Trailing
  ''' backslashes are removed on both paths, so callers can append "\" and a file name; the derived
  ''' path needs a current HttpContext.
  ''' </summary>
  Friend Function GetCrystalReportsRootDir() As String
    Dim ret As String = GetLookupValue("CRConfig", "RootDir", "", False)
    If Len(ret) = 0 Then
      Dim AppDir As String = HttpContext.Current.Server.MapPath(IGWebAppSecure.Main.GetReqAppPath())
      Do While AppDir.EndsWith("\")
        AppDir = Left(AppDir, Len(AppDir) - 1)
      Loop
      AppDir = AppDir & "\_NoWebAccess\CrystalReports"
      ret = AppDir
      Call SetLookupValue("CRConfig", "RootDir", ret)
    Else
      Do While ret.EndsWith("\")
        ret = Left(ret, Len(ret) - 1)
      Loop
    End If
    Return ret
  End Function

  ''' <summary>
  ''' The default C:\Log is saved to the table on first use because SaveToDB is True; trailing
  ''' backslashes are removed, as in GetCrystalReportsRootDir.
  ''' </summary>
  Friend Function GetPrintTmpDir() As String
    Dim ret As String = GetLookupValue("PrintConfig", "TmpDir", "C:\Log", True)
    If Len(ret) = 0 Then
      ret = "C:\Log"
    Else
      Do While ret.EndsWith("\")
        ret = Left(ret, Len(ret) - 1)
      Loop
    End If
    Return ret
  End Function

  ''' <summary>
  ''' The host and port getters all save their default on first use and fall back to it again if the
  ''' stored value is empty; ports are returned as text, not numbers.
  ''' </summary>
  Friend Function GetHostAddr() As String
    Dim ret As String = GetLookupValue("PrintConfig", "PrintHostIP", "127.0.0.1", True)
    If Len(ret) = 0 Then ret = "127.0.0.1"
    Return ret
  End Function

  Friend Function GetHostPort() As String
    Dim ret As String = GetLookupValue("PrintConfig", "PrintHostPort", "10241", True)
    If Len(ret) = 0 Then ret = "10241"
    Return ret
  End Function

  ''' <summary>
  ''' The default "Y" is saved on first use, so the result is True unless the stored value differs;
  ''' the comparison ignores case. If the lookup fails, Setting is left empty and the result is
  ''' False.
  ''' </summary>
  Friend Function GetFetchDontChkSession() As Boolean
    On Error Resume Next
    Dim Setting As String = GetLookupValue("PrintConfig", "FetchDontChkSession", "Y", True)
    GetFetchDontChkSession = (StrComp(Setting, "Y", CompareMethod.Text) = 0)
  End Function

  Friend Function GetExtAppHostAddr() As String
    Dim ret As String = GetLookupValue("ExtAppConfig", "ExtAppHostIP", "127.0.0.1", True)
    If Len(ret) = 0 Then ret = "127.0.0.1"
    Return ret
  End Function

  Friend Function GetExtAppHostPort() As String
    Dim ret As String = GetLookupValue("ExtAppConfig", "ExtAppHostPort", "10239", True)
    If Len(ret) = 0 Then ret = "10239"
    Return ret
  End Function

  ''' <summary>
  ''' A stored value that is not numeric yields 0 through NZInt.
  ''' </summary>
  Friend Function GetDebugLvl() As Integer
    Dim ret As Integer = NZInt(GetLookupValue("BCMain", "DebugLvl", "0", True), 0)
    Return ret
  End Function

  ''' <summary>
  ''' Trailing slashes are trimmed but at least one character is kept. When nothing is configured,
  ''' the request's scheme, host and port are joined with the application path, without a trailing
  ''' slash. Without a current request, the error is skipped and the result stays empty.
  ''' </summary>
  Friend Function GetServerAppURL() As String
    On Error Resume Next
    GetServerAppURL = ServerAppPathURL
    Do While StrComp(Right(GetServerAppURL, 1), "/") = 0 And Len(GetServerAppURL) > 1
      GetServerAppURL = Left(GetServerAppURL, Len(GetServerAppURL) - 1)
    Loop
    If Len(GetServerAppURL) = 0 Then
      GetServerAppURL = HttpContext.Current.Request.Url.GetLeftPart(UriPartial.Authority) & HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c)
    End If
  End Function

  ''' <summary>
  ''' Without a configured URL, the path /Print/FetchJob is added to the current application's root;
  ''' GetFetchExtAppURL does the same with /Print/FetchExtCrystalRpt.
  ''' </summary>
  Friend Function GetFetchPrintURL() As String
    On Error Resume Next
    If Len(FetchPrintURL) = 0 Then
      GetFetchPrintURL = HttpContext.Current.Request.Url.GetLeftPart(UriPartial.Authority) & HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c) & "/Print/FetchJob"
    Else
      GetFetchPrintURL = FetchPrintURL
    End If
  End Function

  Friend Function GetFetchExtAppURL() As String
    On Error Resume Next
    If Len(FetchExtAppURL) = 0 Then
      GetFetchExtAppURL = HttpContext.Current.Request.Url.GetLeftPart(UriPartial.Authority) & HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c) & "/Print/FetchExtCrystalRpt"
    Else
      GetFetchExtAppURL = FetchExtAppURL
    End If
  End Function
#End Region

#Region " JS Popup Functions "
  ''' <summary>
  ''' The window name keeps only letters, digits and underscores, because it also serves as a
  ''' JavaScript variable name when forcefocus is set. An empty result becomes jpop, and a leading
  ''' digit gets an underscore, so "3-Day Report" becomes _3DayReport. The url, caption and CssStyle
  ''' are inserted as given.
  ''' </summary>
  Public Function JSPopupWindowHTML(ByVal url As String, ByVal windowID As String, ByVal caption As String, _
      ByVal width As Integer, ByVal height As Integer, ByVal left As Integer, ByVal top As Integer, _
      ByVal resizable As Boolean, ByVal scrollbars As Boolean, Optional ByVal statusbar As Boolean = False, _
      Optional ByVal forcefocus As Boolean = True, Optional ByVal CssStyle As String = "") As String
    Dim Quote As Char
    Dim sResizable As String = IIf(resizable, "yes", "no")
    Dim sScrollbars As String = IIf(scrollbars, "yes", "no")
    Dim sStatus As String = IIf(statusbar, "yes", "no")
    Dim WinName As String = Regex.Replace(windowID, "[^a-zA-Z0-9_]", "")
    WinName = IIf(Len(WinName) = 0, "jpop", CStr(IIf(IsNumeric(Mid(WinName, 1, 1)), "_", "")) & WinName)
    Quote = """"c
    Return "<a href=" & Quote & "javascript:;" & Quote & " onclick=" & Quote & _
      IIf(forcefocus, "var " & WinName & "=", "") & "window.open('" & url & "','" & WinName & _
      "','width=" & width & ",height=" & height & ",left=" & left & ",top=" & top & _
      ",resizable=" & sResizable & ",scrollbars=" & sScrollbars & ",status=" & sStatus & "');" & _
      IIf(forcefocus, WinName & ".focus();", "") & Quote & _
      IIf(Len(CssStyle) > 0, " class='" & CssStyle & "'", "") & ">" & caption & "</a>"
  End Function

  Public Function JSPopupWindowCall(ByVal url As String, ByVal windowID As String, _
      ByVal width As Integer, ByVal height As Integer, ByVal left As Integer, ByVal top As Integer, _
      ByVal resizable As Boolean, ByVal scrollbars As Boolean, Optional ByVal statusbar As Boolean = False, _
      Optional ByVal forcefocus As Boolean = True) As String
    Dim sResizable As String = IIf(resizable, "yes", "no")
    Dim sScrollbars As String = IIf(scrollbars, "yes", "no")
    Dim sStatus As String = IIf(statusbar, "yes", "no")
    Dim WinName As String = Regex.Replace(windowID, "[^a-zA-Z0-9_]", "")
    WinName = IIf(Len(WinName) = 0, "jpop", IIf(IsNumeric(Mid(WinName, 1, 1)), "_", "") & WinName)
    Return IIf(forcefocus, "var " & WinName & "=", "") & "window.open('" & url & "','" & WinName & _
      "','width=" & width & ",height=" & height & ",left=" & left & ",top=" & top & _
      ",resizable=" & sResizable & ",scrollbars=" & sScrollbars & ",status=" & sStatus & "');" & _
      IIf(forcefocus, WinName & ".focus();", "")
  End Function

  ''' <summary>
  ''' This variant centres the window in the browser: left is (screen.width - width)/2 and top
  ''' subtracts height plus 40, plus 40 more with a status bar. For example, with height 400 and no
  ''' status bar, top uses 440. The feature string is split with '+...+' so that the browser
  ''' evaluates these sums.
  ''' </summary>
  Public Function JSPopupWindowCall(ByVal url As String, ByVal windowID As String, _
      ByVal width As Integer, ByVal height As Integer, _
      ByVal resizable As Boolean, ByVal scrollbars As Boolean, Optional ByVal statusbar As Boolean = False, _
      Optional ByVal forcefocus As Boolean = True) As String
    Dim sResizable As String = IIf(resizable, "yes", "no")
    Dim sScrollbars As String = IIf(scrollbars, "yes", "no")
    Dim sStatus As String = IIf(statusbar, "yes", "no")
    Dim WinName As String = Regex.Replace(windowID, "[^a-zA-Z0-9_]", "")
    WinName = IIf(Len(WinName) = 0, "jpop", IIf(IsNumeric(Mid(WinName, 1, 1)), "_", "") & WinName)
    Return IIf(forcefocus, "var " & WinName & "=", "") & "window.open('" & url & "','" & WinName & _
      "','width=" & width & ",height=" & height & ",left='+(screen.width-" & width & _
      ")/2+',top='+(screen.height-" & (height + 40 + CInt(IIf(statusbar, 40, 0))) & _
      ")/2+',resizable=" & sResizable & ",scrollbars=" & sScrollbars & ",status=" & sStatus & "');" & _
      IIf(forcefocus, WinName & ".focus();", "")
  End Function

  ''' <summary>
  ''' Adds "&amp;Tgt=" and the value of the element tgtTextClientID as it is at click time, so url
  ''' must already contain a query string.
  ''' </summary>
  Public Function JSPopupWindowCall(ByVal url As String, ByVal tgtTextClientID As String, ByVal windowID As String, _
      ByVal width As Integer, ByVal height As Integer, _
      ByVal resizable As Boolean, ByVal scrollbars As Boolean, Optional ByVal statusbar As Boolean = False, _
      Optional ByVal forcefocus As Boolean = True) As String
    Dim sResizable As String = IIf(resizable, "yes", "no")
    Dim sScrollbars As String = IIf(scrollbars, "yes", "no")
    Dim sStatus As String = IIf(statusbar, "yes", "no")
    Dim WinName As String = Regex.Replace(windowID, "[^a-zA-Z0-9_]", "")
    WinName = IIf(Len(WinName) = 0, "jpop", IIf(IsNumeric(Mid(WinName, 1, 1)), "_", "") & WinName)
    Return IIf(forcefocus, "var " & WinName & "=", "") & "window.open('" & url & _
      "&Tgt=' + document.getElementById('" & tgtTextClientID & "').value,'" & WinName & _
      "','width=" & width & ",height=" & height & ",left='+(screen.width-" & width & _
      ")/2+',top='+(screen.height-" & (height + 40 + CInt(IIf(statusbar, 40, 0))) & _
      ")/2+',resizable=" & sResizable & ",scrollbars=" & sScrollbars & ",status=" & sStatus & "');" & _
      IIf(forcefocus, WinName & ".focus();", "")
  End Function

  ''' <summary>
  ''' This variant builds the same centred window.open call as the centred JSPopupWindowCall,
  ''' wrapped in an anchor with an optional CSS class.
  ''' </summary>
  Public Function JSPopupWindowHTML(ByVal url As String, ByVal windowID As String, ByVal caption As String, _
      ByVal width As Integer, ByVal height As Integer, _
      ByVal resizable As Boolean, ByVal scrollbars As Boolean, Optional ByVal statusbar As Boolean = False, _
      Optional ByVal forcefocus As Boolean = True, Optional ByVal CssStyle As String = "") As String
    Dim Quote As Char
    Dim sResizable As String = IIf(resizable, "yes", "no")
    Dim sScrollbars As String = IIf(scrollbars, "yes", "no")
    Dim sStatus As String = IIf(statusbar, "yes", "no")
    Dim WinName As String = Regex.Replace(windowID, "[^a-zA-Z0-9_]", "")
    WinName = IIf(Len(WinName) = 0, "jpop", IIf(IsNumeric(Mid(WinName, 1, 1)), "_", "") & WinName)
    Quote = """"c
    Return "<a href=" & Quote & "javascript:;" & Quote & " onclick=" & Quote & _
      IIf(forcefocus, "var " & WinName & "=", "") & "window.open('" & url & "','" & WinName & _
      "','width=" & width & ",height=" & height & ",left='+(screen.width-" & width & _
      ")/2+',top='+(screen.height-" & (height + 40 + CInt(IIf(statusbar, 40, 0))) & _
      ")/2+',resizable=" & sResizable & ",scrollbars=" & sScrollbars & ",status=" & sStatus & "');" & _
      IIf(forcefocus, WinName & ".focus();", "") & Quote & _
      IIf(Len(CssStyle) > 0, " class='" & CssStyle & "'", "") & ">" & caption & "</a>"
  End Function

  ''' <summary>
  ''' Scripts are registered under fixed keys; ClientScriptManager ignores a second registration
  ''' with the same type and key, so calling both overloads still emits one focus script.
  ''' </summary>
  Public Sub PopUpWindowInit(ByRef CallingPage As Page)
    CallingPage.ClientScript.RegisterClientScriptBlock(CallingPage.GetType(), "focus", "<script>self.focus()</script>")
  End Sub

  Public Sub PopUpWindowInit(ByRef CallingPage As Page, ByVal resizeWidth As Integer, ByVal resizeHeight As Integer, _
      Optional ByVal centered As Boolean = True)
    CallingPage.ClientScript.RegisterClientScriptBlock(CallingPage.GetType(), "focus", "<script>self.focus()</script>")
    Dim ResizeScript As String
    ' Netscape browsers get outerWidth and outerHeight, and all others get resizeTo; centering
    ' uses the requested size, not the window's actual size.
    ResizeScript = "<script> if (parseInt(navigator.appVersion)>3) { if (navigator.appName=='Netscape') { top.outerWidth=" & _
      resizeWidth & "; top.outerHeight=" & resizeHeight & ";   }   else top.resizeTo(" & _
      resizeWidth & "," & resizeHeight & "); } </script>"
    CallingPage.ClientScript.RegisterClientScriptBlock(CallingPage.GetType(), "resizeWindow", ResizeScript)
    If centered Then
      CallingPage.ClientScript.RegisterClientScriptBlock(CallingPage.GetType(), "centerWindow", _
        "<script>window.moveTo((screen.width-" & resizeWidth & ")/2,(screen.height-" & resizeHeight & ")/2);</script>")
    End If
  End Sub
#End Region

#Region " Logging "
  ''' <summary>
  ''' Each call first writes an extra ErrorNotifyUrgent entry asking the caller to move to
  ''' modLogging, forced to the text file. The integer level is then mapped down to the highest
  ''' SeverityLvl threshold it reaches, tested from the most severe level downward. A value between
  ''' ErrorNotify and ErrorNotifyUrgent is therefore logged as ErrorNotify.
  ''' </summary>
  Public Sub Log(ByVal LogModuleCategory As String, ByVal LogData As String, ByVal NotifySeverityLevel As Integer)
    modLogging.Log("Deprecated-" & LogModuleCategory, "Please update to use modLogging.vb in Shared folder instead of SyveVex.Log", _
      modLogging.SeverityLvl.ErrorNotifyUrgent, True, False)
    If NotifySeverityLevel >= modLogging.SeverityLvl.ErrorNotifyUrgent Then
      modLogging.Log("Deprecated-" & LogModuleCategory, LogData, modLogging.SeverityLvl.ErrorNotifyUrgent, False, False)
    ElseIf NotifySeverityLevel >= modLogging.SeverityLvl.ErrorNotify Then
      modLogging.Log("Deprecated-" & LogModuleCategory, LogData, modLogging.SeverityLvl.ErrorNotify, False, False)
    ElseIf NotifySeverityLevel >= modLogging.SeverityLvl.ErrorLogOnly Then
      modLogging.Log("Deprecated-" & LogModuleCategory, LogData, modLogging.SeverityLvl.ErrorLogOnly, False, False)
    ElseIf NotifySeverityLevel >= modLogging.SeverityLvl.DebugInfo Then
      modLogging.Log("Deprecated-" & LogModuleCategory, LogData, modLogging.SeverityLvl.DebugInfo, False, False)
    Else
      modLogging.Log("Deprecated-" & LogModuleCategory, LogData, modLogging.SeverityLvl.InfoOnly, False, False)
    End If
  End Sub

  ''' <summary>
  ''' Logs under the BCMain category, at ErrorNotify unless told otherwise; DBugLog below uses
  ''' BCMainRLog, defaults to DebugInfo and writes to the text file by default.
  ''' </summary>
  Friend Sub ModuleLog(ByVal strData As String, _
      Optional ByVal NotifySeverityLevel As modLogging.SeverityLvl = modLogging.SeverityLvl.ErrorNotify, _
      Optional ByVal ForceLogToTxtFile As Boolean = False, Optional ByVal ForceDoNotLogToDB As Boolean = False)
    modLogging.Log("BCMain", strData, NotifySeverityLevel, ForceLogToTxtFile, ForceDoNotLogToDB)
  End Sub

  Friend Sub DBugLog(ByVal strData As String, _
      Optional ByVal NotifySeverityLevel As modLogging.SeverityLvl = modLogging.SeverityLvl.DebugInfo, _
      Optional ByVal ForceLogToTxtFile As Boolean = True)
    modLogging.Log("BCMainRLog", strData, NotifySeverityLevel, ForceLogToTxtFile, False)
  End Sub
#End Region

#Region " DB Login Details "
  ''' <summary>
  ''' Splits ConnStr into its parts by searching for fixed key text. Password and Pwd values are
  ''' masked before logging, and both log lines go only to the text file. Only "Integrated
  ''' Security=SSPI", in any case, counts as integrated. Because errors are skipped, a failure can
  ''' leave some ByRef outputs unset.
  ''' </summary>
  Friend Sub GetDBLoginDetails(ByRef DBServerName As String, ByRef DBName As String, ByRef IntegratedSecurity As Boolean, _
      ByRef DBUsername As String, ByRef DBPassword As String)
    On Error Resume Next
    Call ModuleLog("zzz GetDBLoginDetails ConnStr: " & _
      Regex.Replace(ConnStr, "(Password|Pwd)\s*=[^;]*", "$1=****", RegexOptions.IgnoreCase), _
      modLogging.SeverityLvl.DebugInfo, True, True)
    DBServerName = _GetStrDetails(ConnStr, "Data Source=")
    DBName = _GetStrDetails(ConnStr, "Initial Catalog=")
    If InStr(ConnStr, "Integrated Security=SSPI", CompareMethod.Text) > 0 Then
      IntegratedSecurity = True
      DBUsername = ""
      DBPassword = ""
    Else
      IntegratedSecurity = False
      DBUsername = _GetStrDetails(ConnStr, "User Id=")
      DBPassword = _GetStrDetails(ConnStr, "Password=")
    End If
    Call ModuleLog("zzz GetDBLoginDetails DBServerName: " & DBServerName & ", DBName: " & DBName & _
      ", IntegratedSecurity: " & IntegratedSecurity & ", DBUsername: " & DBUsername & _
      ", DBPassword: " & IIf(Len(DBPassword) > 0, "****", ""), modLogging.SeverityLvl.DebugInfo, True, True)
  End Sub

  ''' <summary>
  ''' The key is found without regard to case, and the value runs to the next ";" or to the end of
  ''' the string. For "Data Source=srv;Initial Catalog=db", searching for "Initial Catalog=" returns
  ''' db, and a missing key returns "".
  ''' </summary>
  Private Function _GetStrDetails(ByVal strSource As String, ByVal strFind As String) As String
    Dim ret As String = ""
    Dim StartPos As Integer = InStr(strSource, strFind, CompareMethod.Text)
    If StartPos > 0 Then
      StartPos = StartPos + Len(strFind)
      Dim EndPos As Integer = InStr(StartPos, strSource, ";")
      If EndPos > 0 Then
        ret = Mid(strSource, StartPos, EndPos - StartPos)
      Else
        ret = Mid(strSource, StartPos)
      End If
    End If
    Return ret
  End Function
#End Region

End Module
