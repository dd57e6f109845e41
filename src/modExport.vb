Imports System.Globalization
Imports System.IO
Imports System.Security
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Turns DataTables and DataSets into downloadable files and writes them to the current HTTP
''' response. The formats are tab-delimited text, CSV, an HTML table under a spreadsheet content
''' type, dashboard XML and a zipped XLSX workbook. Every public sender builds its text or bytes in
''' memory and ends in _Send, either directly or through _SendText, which adds a UTF-8 byte order
''' mark. Single-table overloads wrap the table with _DS so that one DataSet path serves both.
''' _Tables treats a Nothing DataSet as having no tables, and _Rows yields an optional header row
''' followed by each row's values for every format. Because _Send completes the request, a sender
''' should be the last thing a handler writes.
''' </summary>
Public Module modExport

  ' Sends Data as a download named Filename, then ends the response (no ThreadAbort: callers use On Error handlers).
  Private Sub _Send(ByVal Data() As Byte, ByVal Filename As String, ByVal ContentType As String)
    Dim ctx As HttpContext = HttpContext.Current
    With ctx.Response
      ' Clear drops any output and headers already buffered, so the file is the whole body.
      .Clear()
      .ContentType = ContentType
      ' Path.GetFileName drops any directory part, and double quotes are removed so the name
      ' cannot close the quoted parameter early: "out/re""port.csv" becomes report.csv.
      .AddHeader("Content-Disposition", "attachment; filename=""" & Replace(Path.GetFileName(Filename), """", "") & """")
      .BinaryWrite(Data)
      .Flush()
      ' After the flush, SuppressContent keeps anything written later in the pipeline out of the
      ' download, and CompleteRequest skips the remaining pipeline events.
      .SuppressContent = True
    End With
    ctx.ApplicationInstance.CompleteRequest()
  End Sub

  Private Sub _SendText(ByVal Text As String, ByVal Filename As String, ByVal ContentType As String)
    ' The byte order mark marks the body as UTF-8 inside the file, and the charset suffix marks it
    ' in the header.
    _Send(Encoding.UTF8.GetPreamble().Concat(Encoding.UTF8.GetBytes(Text)).ToArray(), Filename, ContentType & "; charset=utf-8")
  End Sub

  Private Function _Str(ByVal v As Object) As String
    If v Is Nothing OrElse IsDBNull(v) Then Return ""
    ' A value with zero time of day exports as yyyy-MM-dd only; any other time adds HH:mm:ss,
    ' always in invariant culture.
    If TypeOf v Is Date Then Return CDate(v).ToString(If(CDate(v).TimeOfDay.Ticks = 0, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
    ' Invariant culture keeps "." as the decimal separator whatever the server culture, so 1.5
    ' exports as "1.5", not "1,5".
    Return Convert.ToString(v, CultureInfo.InvariantCulture)
  End Function

  Private Function _Tables(ByVal DS As DataSet) As IEnumerable(Of DataTable)
    ' An empty array instead of Nothing lets callers loop without a check.
    Return If(DS Is Nothing, New DataTable() {}, DS.Tables.Cast(Of DataTable)())
  End Function

  Private Function _Rows(ByVal DT As DataTable, ByVal Header As Boolean) As IEnumerable(Of IEnumerable(Of Object))
    Dim cols = DT.Columns.Cast(Of DataColumn)()
    ' ItemArray gives values in column order, so each data row lines up with the header names.
    Dim rows = DT.Rows.Cast(Of DataRow)().Select(Function(r) CType(r.ItemArray, IEnumerable(Of Object)))
    Return If(Header, {cols.Select(Function(c) CObj(c.ColumnName))}.Concat(rows), rows)
  End Function

  ' One block per table; blocks of a multi-table DataSet start with the table's name and end with a blank line.
  Private Function _Delimited(ByVal Tables As IEnumerable(Of DataTable), ByVal Header As Boolean, ByVal Field As Func(Of Object, String), ByVal Delim As String) As String
    Dim sb As New StringBuilder
    ' Table-name lines and blank separators appear only when there are two or more tables, so a
    ' single-table export is just its rows.
    Dim Many As Boolean = Tables.Count() > 1
    For Each t As DataTable In Tables
      ' The table name goes through Field, so it is escaped or cleaned like any value.
      If Many Then sb.Append(Field(t.TableName)).Append(vbCrLf)
      For Each r In _Rows(t, Header)
        sb.Append(String.Join(Delim, r.Select(Field))).Append(vbCrLf)
      Next
      If Many Then sb.Append(vbCrLf)
    Next
    Return sb.ToString()
  End Function

  Private Function _CsvField(ByVal v As Object) As String
    Dim s As String = _Str(v)
    ' A value is quoted when it contains a comma, quote, CR or LF, or has leading or trailing
    ' spaces, and inner quotes are doubled: He said "hi" becomes "He said ""hi""".
    Return If(s.IndexOfAny(",""" & vbCrLf.ToCharArray()) >= 0 OrElse s.Trim() <> s, """" & s.Replace("""", """""") & """", s)
  End Function

  Public Sub SendTXT(ByVal DT As DataTable, ByVal Filename As String, Optional ByVal SendHeaderColNames As Boolean = True, Optional ByVal Delimiter As String = vbTab)
    ' A Nothing table gives an empty DataSet and so an empty file.
    SendTXT(_DS(DT), Filename, SendHeaderColNames, Delimiter)
  End Sub
  Public Sub SendTXT(ByVal DS As DataSet, ByVal Filename As String, Optional ByVal SendHeaderColNames As Boolean = True, Optional ByVal Delimiter As String = vbTab)
    ' TXT has no quoting, so CR LF pairs, lone CR or LF, and the delimiter itself inside a value
    ' each become one space; with a tab delimiter, a value with a tab becomes "a b". Regex.Escape
    ' makes delimiters such as "|" match literally.
    _SendText(_Delimited(_Tables(DS), SendHeaderColNames, Function(v) Regex.Replace(_Str(v), "\r\n|[\r\n]|" & Regex.Escape(Delimiter), " "), Delimiter), Filename, "text/plain")
  End Sub

  Public Sub SendCSV(ByVal DT As DataTable, ByVal Filename As String, Optional ByVal SendHeaderColNames As Boolean = True)
    SendCSV(_DS(DT), Filename, SendHeaderColNames)
  End Sub
  Public Sub SendCSV(ByVal DS As DataSet, ByVal Filename As String, Optional ByVal SendHeaderColNames As Boolean = True)
    _SendText(_Delimited(_Tables(DS), SendHeaderColNames, AddressOf _CsvField, ","), Filename, "text/csv")
  End Sub

  Private Function _DS(ByVal DT As DataTable) As DataSet
    Dim DS As New DataSet
    If DT IsNot Nothing Then
      ' A DataTable can belong to only one DataSet, so a table already in one is copied and the
      ' caller's stays untouched; a free table is added itself and is then owned by the new
      ' DataSet.
      Dim T As DataTable = If(DT.DataSet Is Nothing, DT, DT.Copy())
      ' An unnamed table is called "Sheet1" so the XLSX sheet has a usable name.
      If T.TableName = "" Then T.TableName = "Sheet1"
      DS.Tables.Add(T)
    End If
    Return DS
  End Function

  Public Sub SendHTML(ByVal DT As DataTable, ByVal Filename As String)
    Dim sb As New StringBuilder("<html><head><meta charset=""utf-8""></head><body><table border=""1"">")
    ' A Nothing table still sends an empty table element.
    If DT IsNot Nothing Then
      Dim First As Boolean = True
      For Each r In _Rows(DT, True)
        sb.Append("<tr>")
        For Each v In r
          ' The first row of _Rows holds column names and gets th cells; later rows get td. Every
          ' value is HTML-encoded, so markup in data shows as text.
          sb.Append(If(First, "<th>", "<td>")).Append(HttpUtility.HtmlEncode(_Str(v))).Append(If(First, "</th>", "</td>"))
        Next
        sb.Append("</tr>")
        First = False
      Next
    End If
    _SendText(sb.Append("</table></body></html>").ToString(), Filename, "application/vnd.ms-excel")
  End Sub

  Public Sub SendFile(ByVal Content As String, ByVal Filename As String)
    ' The content type comes from the file extension, so "notes.txt" gives text/plain; Nothing
    ' content sends an empty file.
    _SendText(If(Content, ""), Filename, MimeMapping.GetMimeMapping(Filename))
  End Sub

  ' The XML data format of Crystal (Xcelsius) dashboards: one <variable> per table, named by its TableName.
  Public Sub SendCrystalDashXML(ByVal DS As DataSet)
    ' A Nothing DataSet produces just the data element with no variables.
    Dim sb As New StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?><data>")
    For Each t As DataTable In _Tables(DS)
      sb.Append("<variable name=""").Append(_Xml(t.TableName)).Append(""">")
      For Each r In _Rows(t, False)
        ' There is no header row; each value becomes its own column element, escaped by _Xml.
        sb.Append("<row>").Append(String.Concat(r.Select(Function(v) "<column>" & _Xml(_Str(v)) & "</column>"))).Append("</row>")
      Next
      sb.Append("</variable>")
    Next
    _SendText(sb.Append("</data>").ToString(), "data.xml", "text/xml")
  End Sub

#Region " XLSX "
  Private Function _Xml(ByVal s As String) As String
    ' Control characters not allowed in XML 1.0 are removed, keeping tab, LF and CR;
    ' SecurityElement.Escape then turns < > & " ' into entities.
    Return SecurityElement.Escape(Regex.Replace(If(s, ""), "[\x00-\x08\x0B\x0C\x0E-\x1F]", ""))
  End Function

  Private Function _ColRef(ByVal i As Integer) As String
    ' Maps a zero-based index to bijective base-26 letters: 0 gives A, 25 gives Z, 26 gives AA
    ' (26\26-1=0 is A, 26 Mod 26=0 is A), and 701 gives ZZ.
    Return If(i >= 26, _ColRef(i \ 26 - 1), "") & ChrW(65 + i Mod 26)
  End Function

  Private Function _Sheet(ByVal DT As DataTable) As String
    Dim sb As New StringBuilder("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>")
    Dim n As Integer = 0
    For Each r In _Rows(DT, True)
      ' Row numbers are 1-based, and row 1 holds the column names.
      n += 1
      sb.Append("<row r=""" & n & """>")
      Dim c As Integer = 0
      For Each v In r
        ' The reference is taken and the counter advanced before the null check, so skipped cells
        ' leave later columns on their own letters.
        Dim ref As String = _ColRef(c) & n
        c += 1
        ' Null values write no cell at all, which leaves an empty cell.
        If v Is Nothing OrElse IsDBNull(v) Then Continue For
        If TypeOf v Is Boolean Then
          sb.Append("<c r=""" & ref & """ t=""b""><v>" & If(CBool(v), 1, 0) & "</v></c>")
        ElseIf n > 1 AndAlso (TypeOf v Is Byte OrElse TypeOf v Is Short OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse _
            TypeOf v Is Single OrElse TypeOf v Is Double OrElse TypeOf v Is Decimal) Then
          ' Numeric types below the header become number cells using _Str's invariant format, so
          ' Decimal 1.5 is written as <v>1.5</v>; dates and every other type fall through to text.
          sb.Append("<c r=""" & ref & """><v>" & _Str(v) & "</v></c>")
        Else
          ' Inline strings need no shared-strings part, and xml:space="preserve" keeps leading and
          ' trailing spaces.
          sb.Append("<c r=""" & ref & """ t=""inlineStr""><is><t xml:space=""preserve"">" & _Xml(_Str(v)) & "</t></is></c>")
        End If
      Next
      sb.Append("</row>")
    Next
    Return sb.Append("</sheetData></worksheet>").ToString()
  End Function

  Public Sub SendXLSX(ByVal DT As DataTable, ByVal Filename As String)
    SendXLSX(_DS(DT), Filename)
  End Sub

  ' A minimal SpreadsheetML package: one worksheet per table, named by its TableName (made valid and unique).
  Public Sub SendXLSX(ByVal DS As DataSet, ByVal Filename As String)
    Dim Tables As List(Of DataTable) = _Tables(DS).ToList()
    ' A Nothing or empty DataSet still gets one empty sheet, since a workbook must list at least
    ' one.
    If Tables.Count = 0 Then Tables.Add(New DataTable("Sheet1"))
    Dim Parts As New List(Of KeyValuePair(Of String, String))
    Dim ct As New StringBuilder, wb As New StringBuilder, rels As New StringBuilder, Names As New List(Of String)
    For i As Integer = 1 To Tables.Count
      ' Sheet-name rules: [ ] : * ? / \ and ' become "_", and the name is trimmed and cut to 31
      ' characters.
      Dim nm As String = Left(Regex.Replace(If(Tables(i - 1).TableName, ""), "[\[\]:*?/\\']", "_").Trim(), 31)
      ' An empty name, or one already used ignoring case, keeps up to 24 characters plus "_" and
      ' the position: a second "Data" at position 2 becomes "Data_2", and an unnamed third table
      ' becomes "_3".
      If nm = "" OrElse Names.Contains(nm, StringComparer.OrdinalIgnoreCase) Then nm = Left(nm, 24) & "_" & i
      Names.Add(nm)
      ' The index i ties together the content-type override, the sheetId, the rId and the part
      ' path, so all four must use the same number.
      ct.Append("<Override PartName=""/xl/worksheets/sheet" & i & ".xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/>")
      wb.Append("<sheet name=""" & _Xml(nm) & """ sheetId=""" & i & """ r:id=""rId" & i & """/>")
      rels.Append("<Relationship Id=""rId" & i & """ Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet" & i & ".xml""/>")
      Parts.Add(New KeyValuePair(Of String, String)("xl/worksheets/sheet" & i & ".xml", _Sheet(Tables(i - 1))))
    Next
    Const Hd As String = "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>"
    Parts.Add(New KeyValuePair(Of String, String)("[Content_Types].xml", Hd & "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/>" & ct.ToString() & "</Types>"))
    Parts.Add(New KeyValuePair(Of String, String)("_rels/.rels", Hd & "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/></Relationships>"))
    Parts.Add(New KeyValuePair(Of String, String)("xl/workbook.xml", Hd & "<workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets>" & wb.ToString() & "</sheets></workbook>"))
    Parts.Add(New KeyValuePair(Of String, String)("xl/_rels/workbook.xml.rels", Hd & "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">" & rels.ToString() & "</Relationships>"))
    Using ms As New MemoryStream
      Using zs As New ZipOutputStream(ms)
        zs.UseZip64 = UseZip64.Off
        For Each p In Parts
          Dim b() As Byte = Encoding.UTF8.GetBytes(p.Value)
          ' Every entry is stamped with the current time.
          zs.PutNextEntry(New ZipEntry(p.Key) With {.DateTime = Now})
          zs.Write(b, 0, b.Length)
          zs.CloseEntry()
        Next
        ' Finish writes the zip's central directory, which must happen before ms.ToArray or the
        ' bytes would not be a complete archive.
        zs.Finish()
        _Send(ms.ToArray(), Filename, "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
      End Using
    End Using
  End Sub
#End Region

End Module
