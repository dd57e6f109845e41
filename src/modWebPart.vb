''' <summary>
''' {{…}} tokens in a web part's SQL. A token is {{Name}} or the definition form {{Name|type|…}} (14 '|'-separated fields);
''' it is replaced by the request's value of Name (a dotted name reads a nested object, an array gives a comma list), quoted by
''' its type; {{@@LoginID}}, {{@@Username}}, {{@@AsyncKey}}, {{@@RequestID}} (and {{@@ModKey}}, {{#Name}} for grids) come from
''' the server. Any token that cannot be replaced makes the whole result empty (an invalid query).
''' </summary>
Public Module modWebPart

  Private ReadOnly DefnCols As String() = {"Name", "DataType", "Required", "MinLen", "MaxLen", "MinVal", "MaxVal", "Pattern", "Control", "Options", "OptionValues", "DefaultVal", "Width", "Prompt"}

  ' Replaces each token by Value(name, type); Nothing from Value (or an empty name) makes the result "".
  Private Function ReplaceTokens(ByVal Text As String, ByVal Value As Func(Of String, String, String)) As String
    Dim Parts() As String = Split(NZStr(Text, ""), "{{")
    Dim Out As New StringBuilder(Parts(0))
    For i As Integer = 1 To UBound(Parts)
      Dim p As Integer = InStr(Parts(i), "}}")
      If p = 0 Then Out.Append(Parts(i)) : Continue For
      Dim f() As String = Split(Left(Parts(i), p - 1), "|")
      Dim v As String = If(Len(Trim(f(0))) = 0, Nothing, Value(Trim(f(0)), If(UBound(f) >= 1, Trim(f(1)), "")))
      If v Is Nothing Then Return ""
      Out.Append(v).Append(Mid(Parts(i), p + 2))
    Next
    Return Out.ToString()
  End Function

  ' One token: the server's @@ values, else the request's value of Name as Quote(value, type) gives it; Nothing when there is none.
  Private Function TokenValue(ByVal Name As String, ByVal Type As String, ByVal Data As Object, ByVal Quote As Func(Of Object, String, String), Optional ByVal AsyncKey As String = Nothing, Optional ByVal RequestID As Guid = Nothing) As String
    Select Case LCase(Name)
      Case "@@loginid" : Return CStr(IGWebAppSecure.Main.GetCurrentLoginID())
      Case "@@username" : Return SQLQuotes(IGWebAppSecure.Main.GetCurrentUserName(), DBType.DBStringN)
      Case "@@asynckey" : Return If(AsyncKey Is Nothing, Nothing, SQLQuotes(AsyncKey, DBType.DBStringN))
      Case "@@requestid" : Return If(RequestID = Guid.Empty, Nothing, SQLQuotes(RequestID.ToString(), DBType.DBStringN))
    End Select
    Dim v As Object = Data
    For Each n As String In Split(Name, ".")
      If Not TryGetMember(v, n, v, True) Then Return Nothing
    Next
    Return Quote(v, Type)
  End Function

  ' A value as SQL by the token's type; an array as a comma list of its quoted items.
  Private Function QuoteValue(ByVal v As Object, ByVal Type As String) As String
    If TypeOf v Is Object() Then Return String.Join(",", CType(v, Object()).Select(Function(x) QuoteValue(x, Type)))
    Dim s As String = NZStr(v, "")
    Select Case LCase(Type)
      Case "int", "integer", "bigint", "smallint", "tinyint", "dbl", "float", "decimal", "numeric", "money", "number"
        Return SQLQuotes(s, DBType.DBNumeric)
      Case "bit", "bool", "boolean"
        Return If(s = "", "NULL", If(s = "1" OrElse LCase(s) = "true" OrElse LCase(s) = "on", "1", "0"))
      Case "date" : Return SQLQuotes(s, DBType.DBDate)
      Case "datetime", "dt" : Return SQLQuotes(s, DBType.DBDateTime)
      Case "varchar", "char", "text" : Return SQLQuotes(s, DBType.DBString)
      Case Else : Return SQLQuotes(s, DBType.DBStringN)
    End Select
  End Function

  ' The tokens' values as plain text (web part cache keys).
  Friend Function TokensAsText(ByVal Text As String, ByVal Data As Object) As String
    Return ReplaceTokens(Text, Function(n, t) TokenValue(n, t, Data, Function(v, ty) NZStr(v, "")))
  End Function

  Public Function ProcessStrTokens(ByVal Text As String, ByVal Data As Object, Optional ByVal AsyncKey As String = Nothing, Optional ByVal RequestID As Guid = Nothing) As String
    Return ReplaceTokens(Text, Function(n, t) TokenValue(n, t, Data, AddressOf QuoteValue, AsyncKey, RequestID))
  End Function

  ''' <summary>As ProcessStrTokens, plus {{@@ModKey}} and {{#Name}}: the request's value of Name as a column name, only one of the grid's (DbColNames).</summary>
  Public Function ProcessStrTokensSlickGrid(ByVal Text As String, ByVal Data As Object, ByVal ModKey As String, ByVal DbColNames As String) As String
    Dim Cols As String() = (From c In Split(NZStr(DbColNames, ""), ",") Select Regex.Replace(c, "^.*\sAS\s+|^.*\.|[\[\]\s]", "", RegexOptions.IgnoreCase)).ToArray()
    Return ReplaceTokens(Text, Function(Name, Type)
                                 If StrComp(Name, "@@ModKey", CompareMethod.Text) = 0 Then Return SQLQuotes(ModKey, DBType.DBStringN)
                                 If Left(Name, 1) <> "#" Then Return TokenValue(Name, Type, Data, AddressOf QuoteValue)
                                 Dim Col As String = Replace(Replace(TokenValue(Mid(Name, 2), "", Data, Function(v, t) NZStr(v, "")), "[", ""), "]", "")
                                 Return If(Len(Col) > 0 AndAlso Cols.Contains(Col, StringComparer.OrdinalIgnoreCase), "[" & Col & "]", Nothing)
                               End Function)
  End Function

  ''' <summary>The parameters a text's tokens define, one row each (the 14 fields of the definition form; server tokens left out).</summary>
  Public Sub ProcessStrTokensGetDefinition(ByVal Text As String, ByRef DT As DataTable)
    If DT Is Nothing Then DT = New DataTable
    DT.TableName = "ParamList"
    For Each c As String In DefnCols
      If Not DT.Columns.Contains(c) Then DT.Columns.Add(c, GetType(String))
    Next
    For Each m As Match In Regex.Matches(NZStr(Text, ""), "\{\{(.*?)\}\}", RegexOptions.Singleline)
      Dim f() As String = Split(m.Groups(1).Value, "|")
      Dim Name As String = Trim(f(0))
      If Len(Name) = 0 OrElse Name.StartsWith("@@") OrElse Name.StartsWith("#") OrElse DT.Select("Name='" & Replace(Name, "'", "''") & "'").Length > 0 Then Continue For
      Dim r As DataRow = DT.NewRow()
      For i As Integer = 0 To DefnCols.Length - 1 : r(DefnCols(i)) = If(i <= UBound(f), Trim(f(i)), "") : Next
      DT.Rows.Add(r)
    Next
  End Sub

End Module
