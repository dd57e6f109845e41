Imports System.IO.Compression
Imports System.Text.RegularExpressions

''' <summary>The export handlers and pages (ImportExport/, BCMain/), modExport, DGPaging2 and the rules they rest on.</summary>
<Collection("App")>
Public Class ExportTests
    Private ReadOnly App As AppFixture
    ''' <summary>
    ''' The constant ends with "?" so callers can append query parameters directly.
    ''' </summary>
    Private Const XLSX As String = "ImportExport/ExportXLSX.ashx?"
    ''' <summary>
    ''' The text body that ExportXLSX returns for an unknown column or an unknown comparison in the
    ''' posted JSON.
    ''' </summary>
    Private Const Retry As String = "Error-Please retry. If this happens again, please inform support."

    Public Sub New(App As AppFixture)
        Me.App = App
    End Sub

    ''' <summary>
    ''' Reads the attachment name from Content-Disposition and trims the quotes around it.
    ''' </summary>
    Private Shared Function FileOf(r As HttpResponseMessage) As String
        Return r.Content.Headers.ContentDisposition.FileName.Trim(""""c)
    End Function

    ' The workbook's sheets by name, each as its rows ("a,b;c,d"), read from the package's XML.
    Private Shared Function Sheets(r As HttpResponseMessage) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        ' The whole body is read into memory and opened as a zip package, which is what an xlsx
        ' file is.
        Using z As New ZipArchive(New IO.MemoryStream(r.Content.ReadAsByteArrayAsync().Result))
            ' Returns an entry's full text. A missing entry makes GetEntry return Nothing and the
            ' call fail.
            Dim Read = Function(n As String) New IO.StreamReader(z.GetEntry(n).Open()).ReadToEnd()
            Dim i = 0
            ' The i-th sheet listed in workbook.xml is read from sheet{i}.xml. Names are
            ' HTML-decoded, so "&amp;" becomes "&".
            For Each m As Match In Regex.Matches(Read("xl/workbook.xml"), "<sheet name=""([^""]*)""")
                i += 1
                d(Net.WebUtility.HtmlDecode(m.Groups(1).Value)) = String.Join(";", From row As Match In Regex.Matches(Read("xl/worksheets/sheet" & i & ".xml"), "<row.*?</row>")
                    Select String.Join(",", From c As Match In Regex.Matches(row.Value, "<(?:v|t [^>]*)>(.*?)</") Select Net.WebUtility.HtmlDecode(c.Groups(1).Value)))
            Next
        End Using
        Return d
    End Function

    Private Shared Function Book(r As HttpResponseMessage) As String
        ' Joins "name=rows" pairs with "|", e.g. "Sheet1=A;1|Second=B;b".
        Return String.Join("|", Sheets(r).Select(Function(kv) kv.Key & "=" & kv.Value))
    End Function

    Private Function Sheet1(s As WebClientSession, Url As String, Data As String) As String
        Dim r = Post(s, Url, Data)
        ' A spreadsheet reply (media type containing "sheet") yields the Sheet1 rows. Any other
        ' reply yields its body, so error texts such as Retry compare directly.
        Return If(r.Content.Headers.ContentType.MediaType.Contains("sheet"), Sheets(r)("Sheet1"), Body(r))
    End Function

    <Fact>
    Public Sub ExportXLSXFiltersSortsAndLimitsATableByColumnType()
        ' Each column has a different SQL type, so every filter below goes through a different
        ' type's comparison.
        App.Scalar("CREATE TABLE tblExpTypes (ID int PRIMARY KEY, Name nvarchar(50), Code varchar(10), Amt money, Made datetime, Small smalldatetime, Day date, G uniqueidentifier, Flag bit, Note text)")
        For i = 1 To 3
            ' Row i has Name Alpha/Beta/Gamma, Code A1/B2/C3, Amt 10×i, and dates in month i on
            ' day i+1. Flag is false only for row 2, and Note is n1 to n3.
            App.Scalar("INSERT INTO tblExpTypes VALUES (@i, @n, @c, @a, @m, @m, @d, @g, @f, @t)", "@i", i, "@n", Choose(i, "Alpha", "Beta", "Gamma"), "@c", "ABC".Substring(i - 1, 1) & i,
                       "@a", 10D * i, "@m", New Date(2024, i, i + 1, 10, 0, 0), "@d", New Date(2024, i, i + 1), "@g", New Guid("b2a5c3e1-0000-4000-8000-00000000000" & i), "@f", i <> 2, "@t", "n" & i)
        Next
        Dim s = App.SignedIn()
        ' Selects only ID with one filter, sorted by ID, at most 10 rows. A result of "ID;2" means
        ' the header plus the row with ID 2.
        Dim Ids = Function(Col As String, Comp As String, Val As String) Sheet1(s, Part(App, XLSX & "PartSQL=tblExpTypes"),
            "{""SelectCols"":[""ID""],""FilterCriteria"":[{""ColName"":""" & Col & """,""Comp"":""" & Comp & """,""Val"":""" & Val & """}],""SortOrder"":[{""ColName"":""ID"",""Dirn"":""ASC""}],""__TOPXNoOfRows"":10}")
        Assert.Equal("ID;2", Ids("Name", "EQ", "Beta"))
        Assert.Equal("ID;1", Ids("Code", "LIKE", "A%"))
        Assert.Equal("ID;2;3", Ids("Note", "NOT LIKE", "n1%"))
        Assert.Equal("ID;2;3", Ids("Amt", "GTE", "20"))
        Assert.Equal("ID;1;3", Ids("ID", "NE", "2"))
        ' Made is Jan 2, Feb 3 and Mar 4. Only rows 1 and 2 fall before Feb 10.
        Assert.Equal("ID;1;2", Ids("Made", "LT", "2024-02-10"))
        Assert.Equal("ID;2;3", Ids("Small", "GT", "2024-02-01"))
        ' Row 2's Day is exactly Feb 3, so LTE includes it.
        Assert.Equal("ID;1;2", Ids("Day", "LTE", "2024-02-03"))
        ' The value is given in upper case and still matches the row stored with its lower-case
        ' GUID.
        Assert.Equal("ID;2", Ids("G", "EQ", "B2A5C3E1-0000-4000-8000-000000000002"))
        Assert.Equal("ID;1;3", Ids("Flag", "EQ", "1"))
        ' Filter values of smalldatetime columns stay values (modData.SQLQuotes).
        Assert.Equal("ID", Ids("Small", "GT", "2024-02-01 OR 1=1"))
        Assert.Equal(Retry, Ids("Nope", "EQ", "1"))
        Assert.Equal(Retry, Ids("ID", "XX", "1"))

        ' Amt > 5 keeps every row, and Flag = 1 keeps rows 1 and 3; sorting by Name descending
        ' gives Gamma then Alpha. The object is left unclosed so each call appends its own row
        ' limit.
        Dim All = "{""SelectCols"":[""ID"",""Name""],""FilterCriteria"":[{""ColName"":""Amt"",""Comp"":""GT"",""Val"":""5""},{""ColName"":""Flag"",""Comp"":""EQ"",""Val"":""1""}],""SortOrder"":[{""ColName"":""Name"",""Dirn"":""DESC""}]"
        ' A limit of one keeps only Gamma. The dbo-qualified table name is accepted as well.
        Assert.Equal("ID,Name;3,Gamma", Sheet1(s, Part(App, XLSX & "PartSQL=dbo.tblExpTypes"), All & ",""__TOPXNoOfRows"":1}"))
        Assert.Equal("ID,Name;3,Gamma;1,Alpha", Sheet1(s, Part(App, XLSX & "PartSQL=tblExpTypes"), All & ",""__TOPXNoOfRows"":5}"))
        ' With no __TOPXNoOfRows, both matching rows return.
        Assert.Equal("ID,Name;3,Gamma;1,Alpha", Sheet1(s, Part(App, XLSX & "PartSQL=tblExpTypes"), All & "}"))
        ' Secret is not a column of tblExpTypes, so the request gets Retry.
        Assert.Equal(Retry, Sheet1(s, Part(App, XLSX & "PartSQL=tblExpTypes"), "{""SelectCols"":[""Secret""],""FilterCriteria"":[],""SortOrder"":[],""__TOPXNoOfRows"":5}"))

        ' Define: the table's columns, through a web part.
        App.Scalar("INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (N'ExpTbl', N'/ImportExport/ExportXLSX.ashx?PartSQL=tblExpTypes')")
        ' Define=1 returns the table's columns as JSON in place of a file.
        s.Get(XLSX & "WebPartID=ExpTbl&Define=1")
        Assert.StartsWith("{""RetVal"":0,""RetMsg"":"""",""RetData"":{""ColumnList"":{", s.LastBody)
        Assert.Contains("{""ColumnName"":""Name"",""DataType"":""nvarchar"",""MaxLen"":50},{""ColumnName"":""Code"",""DataType"":""varchar"",""MaxLen"":10}", s.LastBody)
        Assert.Contains("{""ColumnName"":""G"",""DataType"":""uniqueidentifier"",""MaxLen"":null}", s.LastBody)
    End Sub

    <Fact>
    Public Sub ExportXLSXRunsProceduresAndTokenSQLIntoNamedFilesOrReplies()
        ' The widgets sit in different modules, so filtering on ExpMod returns only EXW1.
        App.Scalar("INSERT INTO tblMainWidgets (WidgetID, Module, Category, DispOrder, WidgetHTML) VALUES (N'EXW1', N'ExpMod', N'C', 1, N'<b>x</b>'), (N'EXW2', N'ExpOther', N'C', 2, N'y')")
        App.Scalar("INSERT INTO tblMainLookup (LookupCat, LookupKey, Description) VALUES (N'ExpTest', N'File', @f)", "@f", "Rep_{{ddmmyyyy}}_{{@@LoginID}}")
        App.Scalar("INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (N'ExpSP', N'/ImportExport/ExportXLSX.ashx?PartSQL=spMain_GetWidgets'), " &
                   "(N'ExpTok', @u)", "@u", "/ImportExport/ExportXLSX.ashx?PartSQL=" & Q("SELECT {{n|int|1}} AS N, {{@@LoginID}} AS L"))
        Dim s = App.SignedIn()
        s.Get(XLSX & "WebPartID=ExpSP&Define=1")
        ' For a stored procedure, Define lists its parameters Module, Category and IDs.
        Assert.Matches("""ParamList"":\{""Name"":""ParamList"",""Cols"":\[""Name"",.*""Rows"":\[\{""Name"":""Module"",.*\{""Name"":""Category"",.*\{""Name"":""IDs"",", s.LastBody)
        s.Get(XLSX & "WebPartID=ExpTok&Define=1")
        Assert.Contains("""Rows"":[{""Name"":""n"",""DataType"":""int"",""Required"":""1"",", s.LastBody)

        ' {{yyyymmdd}} in Filename becomes today's date, and the .csv extension selects
        ' comma-separated text.
        Dim r = Post(s, XLSX & "WebPartID=ExpSP&Filename=" & Q("w_{{yyyymmdd}}.csv"), "{""Module"":""ExpMod"",""Category"":""C"",""IDs"":""""}")
        Assert.Equal("w_" & Today.ToString("yyyyMMdd") & ".csv", FileOf(r))
        ' Columns follow the procedure's result order. The null WidgetType is empty, and the HTML
        ' is written as stored.
        Assert.Equal("WidgetID,Module,Category,WidgetType,WidgetHTML,DispOrder" & vbCrLf & "EXW1,ExpMod,C,,<b>x</b>,1" & vbCrLf, Body(r))
        r = Post(s, XLSX & "WebPartID=ExpTok&Filename=" & Q("t_{{@@LoginID}}_{{@@Username}}.txt"), "{""n"":5}")
        ' The signed-in admin has LoginID 1, and the .txt extension gives tab-separated text.
        Assert.Equal("t_1_admin.txt", FileOf(r))
        Assert.Equal("N" & vbTab & "L" & vbCrLf & "5" & vbTab & "1" & vbCrLf, Body(r))
        ' A Filename with no extension gets ".xlsx". SN2 names the second sheet, and the first
        ' keeps the name Sheet1.
        r = Post(s, Part(App, XLSX & "SN2=Second&Filename=plain&PartSQL=" & Q("SELECT 1 AS A; SELECT N'b' AS B")))
        Assert.Equal("plain.xlsx", FileOf(r))
        Assert.Equal("Sheet1=A;1|Second=B;b", Book(r))
        ' A first result set with ExportFilename and SN1…: the file's name and the next sets' sheet names.
        r = Post(s, Part(App, XLSX & "SN2=FromQS&PartSQL=" & Q("SELECT Description AS ExportFilename, N'First' AS SN1 FROM tblMainLookup WHERE LookupCat=N'ExpTest'; SELECT 1 AS A, N'x,y' AS B; SELECT 2 AS C")))
        ' The template's tokens are filled in: Rep_ plus today's date as ddMMyyyy, then _1. The
        ' first result set becomes no sheet of its own.
        Assert.Equal("Rep_" & Today.ToString("ddMMyyyy") & "_1.xlsx", FileOf(r))
        Assert.Equal("First=A,B;1,x,y|FromQS=C;2", Book(r))
        ' SN1 set to No_Column_Names drops the header row, and the value containing a comma is
        ' wrapped in double quotes.
        r = Post(s, Part(App, XLSX & "PartSQL=" & Q("SELECT N'n.csv' AS ExportFilename, N'No_Column_Names' AS SN1; SELECT 1 AS A, N'x,y' AS B")))
        Assert.Equal("1,""x,y""" & vbCrLf, Body(r))

        Dim Reply = Function(Sql As String) Body(Post(s, Part(App, XLSX & "PartSQL=" & Q(Sql))))
        ' Success 1 gives the completion text. Success 0 gives RetMsg, or a generic text when
        ' RetMsg is empty.
        Assert.Equal("Run completed successfully. You may now close this window.", Reply("SELECT 1 AS Success, N'' AS RetMsg"))
        Assert.Equal("failed here", Reply("SELECT 0 AS Success, N'failed here' AS RetMsg"))
        Assert.Equal("An error occurred but no details were provided. Please check with your administrator.", Reply("SELECT 0 AS Success, N'' AS RetMsg"))
        ' RetVal -1 counts as success. RetVal 5 gives RetMsg, "<br/>" and a line with "Data:" and
        ' RetData; with both empty it gives the generic text.
        Assert.Equal("Run completed successfully. You may now close this window.", Reply("SELECT -1 AS RetVal, N'' AS RetMsg, N'' AS RetData"))
        Assert.Equal("m<br/>" & vbCrLf & "Data: d", Reply("SELECT 5 AS RetVal, N'm' AS RetMsg, N'd' AS RetData"))
        Assert.Equal("An error occurred but no details were provided. Please check with your administrator.", Reply("SELECT 5 AS RetVal, N'' AS RetMsg, N'' AS RetData"))
        ' The number of dots names the cause: four for an unknown token, three for SQL that does
        ' not parse, two for a statement that is not a SELECT.
        Assert.Equal("Invalid query format....", Reply("SELECT {{missing}}"))
        Assert.Equal("Invalid query format...", Reply("SELEC 1"))
        Assert.Equal("Invalid query format..", Reply("UPDATE tblMainLookup SET Description=N'' WHERE 1=0"))
        ' The same SELECT posted without going through Part gets the four-dot reply.
        Assert.Equal("Invalid query format....", Body(Post(s, XLSX & "PartSQL=" & Q("SELECT 1 AS A"))))
        ' A client that never signed in gets a JSON reply asking to sign in.
        Assert.Contains("""RetMsg"":""Please sign in.""", Body(Post(App.NewClient(), XLSX & "PartSQL=SELECT%201")))
    End Sub

    <Fact>
    Public Sub SlickGridDataExportExportsAGridsSQLWithItsColumnsOnly()
        App.Scalar("CREATE TABLE tblExpGridRows (K nvarchar(10), D nvarchar(10), Secret nvarchar(10))")
        App.Scalar("INSERT INTO tblExpGridRows VALUES (N'K1', N'one', N's1'), (N'K2', N'two', N's2')")
        ' Only K (Key) and D (Desc) are grid columns of module ExpGrid, so Secret is never
        ' exported.
        App.Scalar("INSERT INTO tblMainSlickGridCols (Module, DispOrder, DBColName, UIColName, ReadOnly) VALUES (N'ExpGrid', 1, N'K', N'Key', 1), (N'ExpGrid', 2, N'D', N'Desc', 0)")
        ' {{Key|varchar}} is a typed parameter, while {{#Col}} is filled with a column name.
        App.Scalar("INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (N'ExpSG', @u)", "@u", "/BCMain/SlickGridDataExport.ashx?PartSQL=" & Q("SELECT {{#Col}} FROM tblExpGridRows WHERE K={{Key|varchar}}"))
        Dim s = App.SignedIn()
        Const SG As String = "BCMain/SlickGridDataExport.ashx?"
        Dim Sql = Q("SELECT {{#Col}} FROM tblExpGridRows WHERE {{@@ModKey}}=N'ExpGrid' ORDER BY K")
        Dim r = Post(s, Part(App, SG & "Filename=" & Q("g_{{@@LoginID}}.csv") & "&PartSQL=" & Sql), "{""ModKey"":""ExpGrid"",""Col"":""D""}")
        Assert.Equal("g_1.csv", FileOf(r))
        ' Col "D" selects only that column, and the rows come in K order.
        Assert.Equal("D" & vbCrLf & "one" & vbCrLf & "two" & vbCrLf, Body(r))
        ' Secret is not one of ExpGrid's columns, so the four-dot reply comes back.
        Assert.Equal("Invalid query format....", Body(Post(s, Part(App, SG & "PartSQL=" & Sql), "{""ModKey"":""ExpGrid"",""Col"":""Secret""}")))
        r = Post(s, Part(App, SG & "PartSQL=" & Q("SELECT N'Grid' AS ExportFilename, N'Keys' AS SN1; SELECT K FROM tblExpGridRows ORDER BY 1")), "{""ModKey"":""ExpGrid""}")
        Assert.Equal("Grid.xlsx", FileOf(r))
        ' The first set names the file (".xlsx" added) and the sheet "Keys".
        Assert.Equal("Keys=K;K1;K2", Book(r))
        ' RetVal 1 is not treated as success here; the reply is the message and the data.
        Assert.Equal("m<br/>" & vbCrLf & "Data: d", Body(Post(s, Part(App, SG & "PartSQL=" & Q("SELECT 1 AS RetVal, N'm' AS RetMsg, N'd' AS RetData")), "{""ModKey"":""ExpGrid""}")))
        Assert.Equal("grid says no", Body(Post(s, Part(App, SG & "PartSQL=" & Q("SELECT 0 AS Success, N'grid says no' AS RetMsg")), "{""ModKey"":""ExpGrid""}")))
        Assert.Equal("Invalid query format...", Body(Post(s, Part(App, SG & "PartSQL=SELEC%201"), "{""ModKey"":""ExpGrid""}")))
        ' A ModKey with no grid columns is turned away before the SQL is run.
        Assert.Equal("No access to grid columns.", Body(Post(s, SG & "PartSQL=SELECT%201", "{""ModKey"":""ExpNone""}")))
        s.Get(SG & "WebPartID=ExpSG&Define=1&ModKey=ExpGrid")
        Assert.Matches("""ParamList"":.*""Rows"":\[\{""Name"":""Key"",""DataType"":""varchar"",", s.LastBody)
        ' Define lists the Key parameter but not the column token #Col.
        Assert.DoesNotContain("""Name"":""#Col""", s.LastBody)
        r = Post(s, SG & "WebPartID=ExpSG&Filename=k.txt", "{""ModKey"":""ExpGrid"",""Col"":""K"",""Key"":""K2""}")
        ' A single column in a .txt file: a header line and the matching row, with no tab.
        Assert.Equal("K" & vbCrLf & "K2" & vbCrLf, Body(r))
    End Sub

    <Fact>
    Public Sub CrystalDashXMLSendsEachResultSetAsANamedVariable()
        Dim s = App.SignedIn()
        Dim Dash = Function(Url As String, Data As String) Body(Post(s, Part(App, "BCMain/JSONDB_CrystalDashXML.ashx?" & Url), Data))
        ' Each result set becomes a variable holding rows of column values, with no column names.
        ' SN1 names the first; the second defaults to Sheet2. "&" is escaped as "&amp;".
        Assert.Equal("<?xml version=""1.0"" encoding=""utf-8""?><data><variable name=""Items""><row><column>1</column><column>a&amp;b</column></row><row><column>2</column><column>x</column></row></variable>" &
                     "<variable name=""Sheet2""><row><column>1</column><column>admin</column></row></variable></data>",
                     Dash("SN1=Items&PartSQL=" & Q("SELECT 1 AS N, {{t}} AS T UNION SELECT 2, N'x' ORDER BY 1; SELECT {{@@LoginID}} AS L, {{@@Username}} AS U"), "{""t"":""a&b""}"))
        ' With no Filename, the file is named data.xml.
        Assert.Equal("data.xml", FileOf(Post(s, Part(App, "BCMain/JSONDB_CrystalDashXML.ashx?PartSQL=SELECT%201"))))
        ' The dot counts differ from ExportXLSX: none for an unknown token, one for an empty
        ' token, two for a statement that is not a SELECT, three for SQL that does not parse.
        Assert.Equal("Invalid query format", Dash("PartSQL=" & Q("SELECT {{nope}}"), "{}"))
        Assert.Equal("Invalid query format.", Dash("PartSQL=" & Q("SELECT {{}}"), "{}"))
        Assert.Equal("Invalid query format..", Dash("PartSQL=" & Q("UPDATE tblMainLookup SET Description=N'' WHERE 1=0"), "{}"))
        Assert.Equal("Invalid query format...", Dash("PartSQL=" & Q("SELEC 1"), "{}"))
    End Sub

    <Fact>
    Public Sub DataExportListsTheLoginsExportsAndDownloadsTheChosenOne()
        ' Target lists login names between bars. An empty Target opens the export to everyone,
        ' while "|nobody|" hides ExpTheirs from admin.
        App.Scalar("INSERT INTO TblMainExport (Description, SQLQuery, Target) VALUES (N'ExpMine', N'SELECT LoginID, DispName FROM tblSecLogins WHERE LoginID=1', N'|admin|'), " &
                   "(N'ExpAll', N'SELECT 1 AS X WHERE 1=0', N''), (N'ExpTheirs', N'SELECT 2 AS X', N'|nobody|')")
        Dim s = App.SignedIn()
        s.Get("ImportExport/DataExport.aspx")
        Assert.Contains(">ExpMine</option>", s.LastBody)
        Assert.Contains(">ExpAll</option>", s.LastBody)
        Assert.DoesNotContain("ExpTheirs", s.LastBody)
        Dim Run = Function(Desc As String, Fmt As String)
                      s.Get("ImportExport/DataExport.aspx")
                      ' Reads the option's value for the description from the fresh page and
                      ' HTML-decodes it before posting it back.
                      Dim v = Net.WebUtility.HtmlDecode(Regex.Match(s.LastBody, "<option value=""([^""]*)"">" & Desc & "<").Groups(1).Value)
                      Return s.PostBack(New Dictionary(Of String, String) From {{"ddlListViews", v}, {"ddlFormat", Fmt}, {"btnExport", "Export"}})
                  End Function
        Dim r = Run("ExpMine", "xls")
        Assert.Equal("ExpMine.xls", FileOf(r))
        Assert.Equal("application/vnd.ms-excel", r.Content.Headers.ContentType.MediaType)
        ' The xls format is an HTML table served with the Excel media type.
        Assert.Contains("<tr><th>LoginID</th><th>DispName</th></tr><tr><td>1</td><td>Test Administrator</td></tr></table>", Body(r))
        r = Run("ExpMine", "csv")
        Assert.Equal("ExpMine.csv", FileOf(r))
        Assert.Equal("LoginID,DispName" & vbCrLf & "1,Test Administrator" & vbCrLf, Body(r))
        ' ExpAll returns no rows, and the reply begins "Please Specify URL/HTML".
        Assert.StartsWith("Please Specify URL/HTML", Body(Run("ExpAll", "csv")))
    End Sub

    <Fact>
    Public Sub GenericExportListsTheModulesExportsAndRunsThem()
        App.Scalar("CREATE TABLE tblExpGenRows (Code nvarchar(10), Qty int)")
        App.Scalar("CREATE TABLE tblExpGenNone (Code nvarchar(10))")
        App.Scalar("INSERT INTO tblExpGenRows VALUES (N'a', 1), (N'b', 2)")
        ' ExpCSV writes headers, sorts by Qty descending and names its file with {{DateTime}}.
        ' ExpTab has no header and no file name. The other rows cover a NULL source, an empty
        ' table, an ID with a semicolon and another module.
        App.Scalar("INSERT INTO tblMainExportSetup (ExportID, Module, ExportDescription, ExportFormat, ExportFileName, Export_TblViewFn, Export_OrderBy, Export_IncludeHeaderColNames) VALUES " &
                   "(N'ExpCSV', N'ExpM', N'Rows as CSV', N'csv', N'Rows {{DateTime}}.csv', N'tblExpGenRows', N'Qty DESC', 1), (N'ExpTab', N'ExpM2', N'Rows as tab', N'tab', N'', N'tblExpGenRows', N'', 0), " &
                   "(N'ExpNoFn', N'ExpM', N'No source', N'csv', N'', NULL, N'', 1), (N'ExpEmpty', N'ExpM', N'Empty', N'csv', N'', N'tblExpGenNone', N'', 1), " &
                   "(N'Exp;Semi', N'ExpM', N'Semicolon', N'csv', N'', N'tblExpGenRows', N'', 1), (N'ExpOther', N'ExpX', N'Other module', N'csv', N'', N'tblExpGenRows', N'', 1)")
        Dim s = App.SignedIn()
        ' Mods lists the allowed modules separated by "|"; Title appears in the heading.
        s.Get("ImportExport/GenericExport.aspx?Mods=ExpM|ExpM2&Title=Stock")
        Assert.Contains("Export Manager (Stock)", s.LastBody)
        Assert.Contains("<td>Rows as tab</td>", s.LastBody)
        Assert.DoesNotContain("Other module", s.LastBody)
        ' Each click posts this page back as it was loaded, though each export moves its row to the top of the list.
        Dim Page = s.LastBody, Url = s.LastUrl
        Dim Run = Function(ID As String)
                      ' The first page's URL and body are restored so each PostBack replays that
                      ' page's form.
                      s.LastUrl = Url : s.LastBody = Page
                      ' Finds the __doPostBack target of the link on the row whose cell holds ID.
                      ' The quotes may appear encoded as &#39;.
                      Dim Target = Regex.Match(s.LastBody, "__doPostBack\((?:'|&#39;)([^'&]+)(?:'|&#39;)[^<]*</a></td><td>" & ID & "</td>").Groups(1).Value
                      Return s.PostBack(New Dictionary(Of String, String) From {{"__EVENTTARGET", Target}, {"__EVENTARGUMENT", ""}})
                  End Function
        Dim r = Run("ExpTab")
        ' An empty ExportFileName leaves the file named after the ExportID, with no extension.
        Assert.Equal("ExpTab", FileOf(r))
        Assert.Equal("a" & vbTab & "1" & vbCrLf & "b" & vbTab & "2" & vbCrLf, Body(r))
        r = Run("ExpCSV")
        ' {{DateTime}} becomes the date as yyyyMMdd, a space and six digits of time.
        Assert.Matches("^Rows " & Today.ToString("yyyyMMdd") & " \d{6}\.csv$", FileOf(r))
        Assert.Equal("Code,Qty" & vbCrLf & "b,2" & vbCrLf & "a,1" & vbCrLf, Body(r))
        ' The run records ExportedOn and the exporting LoginID, here 1.
        Assert.Equal(1, CInt(App.Scalar("SELECT LoginID FROM tblMainExportSetup WHERE ExportID=N'ExpCSV' AND ExportedOn IS NOT NULL")))
        s.Get("ImportExport/GenericExport.aspx?Mods=ExpM")
        Assert.Contains("<td>Test Administrator</td>", s.LastBody)
        Assert.StartsWith("Export_TblViewFn missing", Body(Run("ExpNoFn")))
        Assert.StartsWith("No export records found for ExportID ExpEmpty", Body(Run("ExpEmpty")))
        ' The Exp;Semi row exists, yet the reply reports the ExportID as not found.
        Assert.StartsWith("ExportID not found in tblMainExportSetup", Body(Run("Exp;Semi")))
        s.Get("ImportExport/GenericExport.aspx?Mods=ExpM&Title=" & Q("Nuts & Bolts"))
        ' The title is HTML-encoded in the heading.
        Assert.Contains("Export Manager (Nuts &amp; Bolts)", s.LastBody)
        s.Get("ImportExport/GenericExport.aspx")
        Assert.Equal("You need to specify allowed export modules (Mods) to process exports.", s.LastBody)
        Dim Anon = App.NewClient()
        Anon.Get("ImportExport/GenericExport.aspx?Mods=ExpM")
        Assert.Equal("You need to be logged in to process exports.", Anon.LastBody)
    End Sub

    <Fact>
    Public Sub ImportSampleSendsTheHeaderSampleOrTheAdminWorkbook()
        ' TableColDescription lists the import's columns separated by "|". ExpS2 lists none.
        App.Scalar("INSERT INTO tblMainImportSetup (ImportID, Module, ImportDescription, TableColDescription, ImportToTmpTable, SheetIdentifier) VALUES " &
                   "(N'ExpS1', N'ExpM', N'Sample import', N'Code|Name|Status', N'tblExpSampleTmp', N'%Stock%'), (N'ExpS2', N'ExpM', N'No columns', N'', N'tblExpSampleTmp', N'')")
        Dim s = App.SignedIn()
        Dim r = s.Get("ImportExport/ImportSample.aspx?ImpID=ExpS1")
        Assert.Equal("ExpS1_Sample.xlsx", FileOf(r))
        ' The sample is a single sheet holding only the column names.
        Assert.Equal("Sheet1=Code,Name,Status", Book(r))
        r = s.Get("ImportExport/ImportSample.aspx?ImpID=ExpS1&AdminFormat=1")
        ' AdminFormat gives two sheets: the setup row and the definition of the import's table.
        Assert.Equal("ImportFormat_ExpS1.td.xlsx", FileOf(r))
        Dim W = Sheets(r)
        Assert.Equal({"tblMainImportSetup", "tblExpSampleTmp"}, W.Keys.ToArray())
        Assert.StartsWith("v1|tblMainImportSetup,ImportID,Module,ImportFileName,ImportDescription,", W("tblMainImportSetup"))
        ' The "Data Install:" row carries the setup's values, with both dates written as
        ' 2000-01-01.
        Assert.Contains(";Data Install:,ExpS1,ExpM,,Sample import,,,,Code|Name|Status,tblExpSampleTmp,,,%Stock%,,2000-01-01,2000-01-01,,0", W("tblMainImportSetup"))
        Dim Rows = W("tblExpSampleTmp").Split(";"c)
        ' Fixed columns RowNo to StatusRemarks come before the import's own Code, Name and Status.
        Assert.Equal("v1|tblExpSampleTmp,RowNo,ImportID,SheetName,ProcessDate,ImportRemarks,ImportStatus,StatusRemarks,Code,Name,Status", Rows(0))
        ' RowNo is an int IDENTITY(1,1), and each of the import's own columns is nvarchar(max).
        Assert.Equal("DataType:,int|IDENTITY(1,1),int,nvarchar(200),datetime,nvarchar(max),nvarchar(200),nvarchar(max),nvarchar(max),nvarchar(max),nvarchar(max)", Rows(1))
        Assert.StartsWith("Primary Key:CLUSTERED,[RowNo] ASC,", Rows(4))
        Assert.StartsWith("!!! Instructions:", Rows(7))
        s.Get("ImportExport/ImportSample.aspx")
        Assert.Equal("You need to specify an ImportID to download the sample format", s.LastBody)
        s.Get("ImportExport/ImportSample.aspx?ImpID=ExpS2")
        Assert.Equal("No columns specified for import format", s.LastBody)
        s.Get("ImportExport/ImportSample.aspx?ImpID=ExpNone")
        ' An ImportID with no setup row gets the same reply as one with no columns.
        Assert.Equal("No columns specified for import format", s.LastBody)
    End Sub

    ' The grid's rows as their ItemCode values.
    Private Shared Function Codes(Html As String) As String
        Return String.Join(",", From m As Match In Regex.Matches(Html, "<td>(I\d+)</td>") Select m.Groups(1).Value)
    End Function

    Private Shared Function Lbl(Html As String, ID As String) As String
        ' Returns the text of the element with the given id, up to the next tag.
        Return Regex.Match(Html, "id=""" & ID & """[^>]*>([^<]*)<").Groups(1).Value
    End Function

    ' Posts ImportDetails back as the browser does: the event's control, the filter and the page chosen ("": no pager shown).
    Private Shared Function Pick(s As WebClientSession, Target As String, Show As String, Optional PageNo As String = "1") As HttpResponseMessage
        Dim f As New Dictionary(Of String, String) From {{"__EVENTTARGET", Target}, {"rblShow", Show}}
        ' An empty PageNo leaves cmbPage out of the post, as when no pager is rendered.
        If PageNo <> "" Then f("cmbPage") = PageNo
        Return s.PostBack(f)
    End Function

    <Fact>
    Public Sub ImportDetailsPagesFiltersAndExportsARunsRows()
        App.Scalar("CREATE TABLE tblExpDetTmp (RowNo int IDENTITY(1,1) PRIMARY KEY, ImportID int, SheetName nvarchar(200), ProcessDate datetime, ImportRemarks nvarchar(max), ItemCode nvarchar(max))")
        For i = 1 To 15
            ' Rows 1 to 14 belong to import 901 and row 15 to 902. Rows 4 and 9 carry error
            ' remarks.
            App.Scalar("INSERT INTO tblExpDetTmp (ImportID, SheetName, ImportRemarks, ItemCode) VALUES (@id, N'S', @r, @c)", "@id", If(i = 15, 902, 901), "@r", If(i = 4 OrElse i = 9, "ERR: bad qty", "IMPORTED"), "@c", "I" & i)
        Next
        ' The ID in parentheses after "|" in ResultMsg picks the rows shown for this run, here
        ' 901.
        Dim Run = CInt(App.Scalar("INSERT INTO tblMainImportHistory (ImportID, ImportDescription, ImportToTmpTable, ResultMsg) VALUES (N'ExpD', N'Detail import', N'tblExpDetTmp', N'Imported 14 row(s)|(901)'); SELECT SCOPE_IDENTITY()"))
        ' The setup rows give 902 for ExpD. ExpDBad adds " OR (1=1)" after its ID.
        App.Scalar("INSERT INTO tblMainImportSetup (ImportID, Module, ImportDescription, ImportToTmpTable, ResultMsg) VALUES (N'ExpD', N'ExpM', N'Detail import', N'tblExpDetTmp', N'done|(902)'), " &
                   "(N'ExpDBad', N'ExpM', N'Unsafe', N'tblExpDetTmp', N'x|(901) OR (1=1)')")
        Dim s = App.SignedIn()
        s.Get("ImportExport/ImportDetails.aspx?ImpRunID=" & Run)
        Assert.Contains("Import Details for Detail import", s.LastBody)
        ' The first view shows error rows only, I4 and I9.
        Assert.Equal("I4,I9", Codes(s.LastBody))
        Assert.Equal("2 record(s)", Lbl(s.LastBody, "lblResultCount"))
        Pick(s, "rblShow$1", "OK")
        ' "OK" shows the 12 imported rows (14 minus 2 errors), ten per page: I1 to I12 without I4
        ' and I9, then I13 and I14 on page 2.
        Assert.Equal("I1,I2,I3,I5,I6,I7,I8,I10,I11,I12", Codes(s.LastBody))
        Assert.Equal("of 2", Lbl(s.LastBody, "lblTotalPages"))
        Assert.Equal("12 record(s)", Lbl(s.LastBody, "lblResultCount"))
        Pick(s, "NextPage", "OK")
        Assert.Equal("I13,I14", Codes(s.LastBody))
        Assert.Contains("<option selected=""selected"" value=""2"">2</option>", s.LastBody)
        Pick(s, "cmbPage", "OK", "1")
        Assert.Equal("I1,I2,I3,I5,I6,I7,I8,I10,I11,I12", Codes(s.LastBody))
        Pick(s, "LastPage", "OK")
        Assert.Equal("I13,I14", Codes(s.LastBody))
        ' "ALL" shows all 14 rows of import 901.
        Pick(s, "rblShow$2", "ALL")
        Assert.Equal("14 record(s)", Lbl(s.LastBody, "lblResultCount"))
        Assert.Equal("I1,I2,I3,I4,I5,I6,I7,I8,I9,I10", Codes(s.LastBody))
        Pick(s, "NextPage", "ALL")
        Assert.Equal("I11,I12,I13,I14", Codes(s.LastBody))
        ' FirstPage returns to page 1 even though cmbPage posts 2.
        Pick(s, "FirstPage", "ALL", "2")
        Assert.Equal("I1,I2,I3,I4,I5,I6,I7,I8,I9,I10", Codes(s.LastBody))
        Pick(s, "rblShow$1", "OK")
        ' The export holds every row of the current filter, not just the current page: 12 rows
        ' plus the header make 13.
        Dim r = Pick(s, "lnkExport", "OK")
        ' The file is named ImportID_RunID_ImportDetails.xlsx.
        Assert.Equal("ExpD_" & Run & "_ImportDetails.xlsx", FileOf(r))
        Dim Rows = Sheets(r)("Sheet1").Split(";"c)
        Assert.Equal("RowNo,ImportID,SheetName,ProcessDate,ImportRemarks,ItemCode", Rows(0))
        Assert.Equal(13, Rows.Length)
        ' ProcessDate is null, so the row text has five values for six headers.
        Assert.Equal("14,901,S,IMPORTED,I14", Rows(12))

        ' By ImpID: the setup row's IDs; no error rows gives the filter's message.
        s.Get("ImportExport/ImportDetails.aspx?ImpID=ExpD")
        Assert.Equal("", Codes(s.LastBody))
        Assert.Contains("Great! No error records found", s.LastBody)
        ' By ImpID the rows come from import 902, only I15. One row needs no pager, so cmbPage is
        ' left out.
        Pick(s, "rblShow$1", "OK", "")
        Assert.Equal("I15", Codes(s.LastBody))
        s.Get("ImportExport/ImportDetails.aspx?ImpID=ExpDBad")
        Assert.Contains("Import Details for Unsafe", s.LastBody)
        ' The heading still shows, but the added " OR (1=1)" brings in no rows.
        Assert.Equal("", Codes(s.LastBody))
        s.Get("ImportExport/ImportDetails.aspx")
        ' With neither ImpRunID nor ImpID, the page answers with plain text.
        Assert.Equal("There are no details for this import.", s.LastBody)
    End Sub
End Class
