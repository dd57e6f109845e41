Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>ImportExport/GenericImport.aspx, modImport and the import service, and the rules they rest on.</summary>
<Collection("App")>
Public Class ImportTests
    Private ReadOnly App As AppFixture
    ''' <summary>
    ''' Query prefix for the import page; each test appends its module name after Mods= and may add
    ''' further parameters such as &amp;Title=, &amp;NoSvc=1 or &amp;ImportParam1=.
    ''' </summary>
    Private Const Page As String = "ImportExport/GenericImport.aspx?Mods="

    ''' <summary>
    ''' Shared because xUnit builds a new instance for every test; an instance field would run the
    ''' CREATE again, and SQL Server refuses to create a table that already exists.
    ''' </summary>
    Private Shared Made As Boolean

    Public Sub New(App As AppFixture)
        Me.App = App
        ' The imports' temp table, in the layout of ImportSample's admin template.
        If Not Made Then App.Scalar("CREATE TABLE tblImpTmp (RowNo int IDENTITY(1,1) PRIMARY KEY, ImportID int NULL, SheetName nvarchar(200) NULL, ProcessDate datetime NULL, " &
            "ImportRemarks nvarchar(max) DEFAULT N'', ItemCode nvarchar(max) NULL, ItemName nvarchar(max) NULL, Qty nvarchar(max) NULL)") : Made = True
    End Sub

    ''' <summary>
    ''' Inserts one tblMainImportSetup row whose rows all land in tblImpTmp. Cols is the
    ''' pipe-separated list of temp-table columns, and its count is what an uploaded row's fields
    ''' are checked against. Ident is a LIKE pattern; the tests pair %Stock% with Stock.txt. The
    ''' description is always "Import " &amp; ID, which the list test looks for. Status and TmpIDs
    ''' let a test preset a run that is already waiting on the service, with TmpIDs in the "|" &amp;
    ''' ID form.
    ''' </summary>
    Private Sub Setup(ID As String, Module_ As String, Cols As String, Ident As String, Multi As Integer, Optional Status As String = "", Optional TmpIDs As String = "")
        App.Scalar("INSERT INTO tblMainImportSetup (ImportID, Module, ImportDescription, TableColDescription, ImportToTmpTable, SheetIdentifier, MultiUpload, ImportStatus, TmpTblImportID)" &
            " VALUES (@i, @m, @d, @c, N'tblImpTmp', @s, @u, @st, @t)", "@i", ID, "@m", Module_, "@d", "Import " & ID, "@c", Cols, "@s", Ident, "@u", Multi, "@st", Status, "@t", TmpIDs)
    End Sub

    ' Opens the page, then posts its form back as the browser does: multipart, the file in the RadUpload's input, __doPostBack('btnUpload').
    Private Function Upload(Url As String, FileName As String, Content As String) As WebClientSession
        ' The session signs in before the GET, so the hidden fields read back (view state and the
        ' like) belong to this session's page and are accepted on the post.
        Dim s = App.SignedIn()
        s.Get(Url)
        Dim Form As New MultipartFormDataContent()
        Dim Fields As New Dictionary(Of String, String)
        ' Copies every hidden input by name. The values are HTML-decoded because the page writes
        ' them encoded inside attributes.
        For Each m As Match In Regex.Matches(s.LastBody, "<input[^>]*type=""hidden""[^>]*>")
            Fields(Regex.Match(m.Value, "name=""([^""]*)""").Groups(1).Value) = Net.WebUtility.HtmlDecode(Regex.Match(m.Value, "value=""([^""]*)""").Groups(1).Value)
        Next
        ' Set after the copy, so it replaces the page's own empty __EVENTTARGET rather than being
        ' replaced by it.
        Fields("__EVENTTARGET") = "btnUpload"
        For Each kv In Fields
            ' The name is wrapped in quotes by hand because MultipartFormDataContent puts it into
            ' Content-Disposition exactly as given.
            Form.Add(New StringContent(kv.Value), """" & kv.Key & """")
        Next
        Dim File As New ByteArrayContent(Encoding.UTF8.GetBytes(Content))
        ' The part takes its name from the first type="file" input in the page, so the pattern
        ' relies on type appearing before name in that tag. The file name is quoted as well, and
        ' its extension decides the outcome: the .csv upload is refused.
        File.Headers.ContentDisposition = New ContentDispositionHeaderValue("form-data") With {.Name = """" & Regex.Match(s.LastBody, "type=""file"" name=""([^""]+)""").Groups(1).Value & """", .FileName = """" & FileName & """"}
        Form.Add(File)
        ' Replaces LastBody with the post's reply, so Errors and the later asserts read the
        ' upload's result rather than the first GET.
        s.LastBody = s.Client.PostAsync(Url, Form).Result.Content.ReadAsStringAsync().Result
        Return s
    End Function

    ''' <summary>
    ''' Returns the inner HTML of the lblError span, or "" when the span is absent or empty.
    ''' Singleline lets .*? run across the &lt;li&gt; lines.
    ''' </summary>
    Private Function Errors(s As WebClientSession) As String
        Return Regex.Match(s.LastBody, "id=""lblError""[^>]*>(.*?)</span>", RegexOptions.Singleline).Groups(1).Value
    End Function

    ''' <summary>
    ''' Polls up to 40 times at 250 ms, about 10 s in all, and returns the last value read. A
    ''' service that never finishes therefore fails Assert.Equal with its actual status instead of
    ''' hanging the test.
    ''' </summary>
    Private Function WaitFor(Sql As String, Expected As String, ParamArray Args() As Object) As String
        Dim v As String = ""
        For i As Integer = 1 To 40
            v = CStr(App.Scalar(Sql, Args))
            If v = Expected Then Exit For
            Threading.Thread.Sleep(250)
        Next
        Return v
    End Function

    ''' <summary>
    ''' One past the largest ImportID present, or 1 on an empty table. Tests read it before
    ''' uploading and expect the page to use that same ID, which holds because tests in the "App"
    ''' collection run one at a time.
    ''' </summary>
    Private Function NextTmpID() As Integer
        Return CInt(App.Scalar("SELECT ISNULL(MAX(ImportID),0)+1 FROM tblImpTmp"))
    End Function

    <Fact>
    Public Sub TheListShowsTheModulesImportsAndTheLastColumnOnlyToSecurityAdmins()
        ' A second module is set up so the page can be seen to filter by Mods: only ListMod's
        ' import may appear.
        Setup("List1", "ListMod", "A|B", "%List%", 0)
        Setup("Other1", "OtherMod", "A|B", "%Other%", 0)
        ' A login inserted with nothing else, used below to show that the admin-format link is
        ' withheld while the import list is still shown.
        App.Scalar("INSERT INTO tblSecLogins (LoginName, DispName) VALUES (N'importclerk', N'Import Clerk')")
        Dim s = App.SignedIn()
        s.Get(Page & "ListMod&Title=Stock")
        Assert.Contains("Import Manager (Stock)", s.LastBody)
        Assert.Contains("<td>Import List1</td>", s.LastBody)
        Assert.DoesNotContain("Import Other1", s.LastBody)
        Assert.Contains("ImportSample.aspx?ImpID=List1&amp;AdminFormat=1", s.LastBody)
        ' spnMsg stays hidden when no import of the module is in progress.
        Assert.Contains("display:none", Regex.Match(s.LastBody, "id=""spnMsg""[^>]*").Value)
        s.Get(Page & "ListMod&Title=" & Q("Nuts & Bolts"))
        ' The Title is HTML-encoded in the heading, so & comes back as &amp;.
        Assert.Contains("Import Manager (Nuts &amp; Bolts)", s.LastBody)
        s = App.SignedIn("importclerk")
        s.Get(Page & "ListMod")
        Assert.Contains("<td>Import List1</td>", s.LastBody)
        Assert.DoesNotContain("AdminFormat=1", s.LastBody)
    End Sub

    <Fact>
    Public Sub WithoutSignInOrModsThePageSaysWhatIsMissing()
        Dim s = App.NewClient()
        s.Get(Page & "ListMod")
        ' The page answers with bare text and no markup, so the whole body is compared.
        Assert.Equal("You need to be logged in to process imports.", s.LastBody)
        s = App.SignedIn()
        s.Get("ImportExport/GenericImport.aspx")
        Assert.Equal("You need to specify allowed import modules (Mods) to process imports.", s.LastBody)
    End Sub

    <Fact>
    Public Sub AnImportInProgressIsShownAndTheWokenServiceFinishesIt()
        Dim T = NextTmpID()
        App.Scalar("INSERT INTO tblImpTmp (ImportID, SheetName, ItemCode) VALUES (@t, N'Waiting', N'W1')", "@t", T)
        ' Status PENDING SVC and TmpTblImportID "|T" mimic an upload that has already filled
        ' tblImpTmp, so only the service's part is left to run.
        Setup("Prog1", "ProgMod", "ItemCode|ItemName|Qty", "%Prog%", 0, "PENDING SVC", "|" & T)
        Dim s = App.SignedIn()
        s.Get(Page & "ProgMod")
        Assert.Contains(": Data import in progress.", s.LastBody)
        ' While the import runs, divMain is hidden and the progress message is shown in its place.
        Assert.Contains("display:none", Regex.Match(s.LastBody, "id=""divMain""[^>]*").Value)
        Assert.Equal("COMPLETED", WaitFor("SELECT ImportStatus FROM tblMainImportSetup WHERE ImportID=N'Prog1'", "COMPLETED"))
        ' ResultMsg ends with the temp ID in brackets; for T = 5 that is "|(5)".
        Assert.EndsWith("|(" & T & ")", CStr(App.Scalar("SELECT ResultMsg FROM tblMainImportSetup WHERE ImportID=N'Prog1'")))
        Assert.Equal("IMPORTED", App.Scalar("SELECT ImportRemarks FROM tblImpTmp WHERE ImportID=@t", "@t", T))
    End Sub

    <Fact>
    Public Sub AnUploadedTextFileStartsARunThatTheServiceImports()
        ' MultiUpload = 1: the run is also recorded as its own tblMainImportHistory row, which is
        ' what the asserts below read.
        Setup("Up1", "UpMod", "ItemCode|ItemName|Qty", "%Stock%", 1)
        ' Two tab-separated rows with a blank line between them, which must not become a row (the
        ' count expected is 2). The second row's middle field is quoted and holds a tab, so it
        ' must come back as one field, "Big<tab>box", without the quotes. The apostrophe checks
        ' that text with quote marks is stored intact.
        Dim s = Upload(Page & "UpMod", "Stock.txt", "A1" & vbTab & "Widget's" & vbTab & "3" & vbLf & vbLf & "B2" & vbTab & """Big" & vbTab & "box""" & vbTab & "5" & vbLf)
        Assert.Equal("", Errors(s))
        ' A successful upload answers with a script that reloads the page.
        Assert.Contains("document.location=document.location", s.LastBody)
        ' The newest run of Up1, then the temp-table ID that run filled.
        Dim Run = CInt(App.Scalar("SELECT MAX(ImportRunID) FROM tblMainImportHistory WHERE ImportID=N'Up1'"))
        Dim T = CInt(App.Scalar("SELECT TmpTblImportID FROM tblMainImportHistory WHERE ImportRunID=@r", "@r", Run))
        Assert.Equal(2, CInt(App.Scalar("SELECT COUNT(*) FROM tblImpTmp WHERE ImportID=@t", "@t", T)))
        Assert.Equal("Widget's", App.Scalar("SELECT ItemName FROM tblImpTmp WHERE ImportID=@t AND ItemCode=N'A1' AND Qty=N'3'", "@t", T))
        Assert.Equal("Big" & vbTab & "box", App.Scalar("SELECT ItemName FROM tblImpTmp WHERE ImportID=@t AND ItemCode=N'B2' AND Qty=N'5'", "@t", T))
        ' The history row is waited on first, then the setup row, since both are expected to end
        ' COMPLETED.
        Assert.Equal("COMPLETED", WaitFor("SELECT ImportStatus FROM tblMainImportHistory WHERE ImportRunID=@r", "COMPLETED", "@r", Run))
        Assert.EndsWith("|(" & T & ")", CStr(App.Scalar("SELECT ResultMsg FROM tblMainImportHistory WHERE ImportRunID=@r", "@r", Run)))
        Assert.Equal("COMPLETED", WaitFor("SELECT ImportStatus FROM tblMainImportSetup WHERE ImportID=N'Up1'", "COMPLETED"))
    End Sub

    <Fact>
    Public Sub WithNoSvcThePageRunsTheImportItself()
        Setup("NoSvc1", "NoSvcMod", "ItemCode|ItemName|Qty", "%Parts%", 0)
        Dim T = NextTmpID()
        ' With NoSvc=1 the import runs inside the request, so the status is already COMPLETED when
        ' the reply arrives and nothing is polled. ImportParam1 is stored on the setup row.
        Dim s = Upload(Page & "NoSvcMod&NoSvc=1&ImportParam1=Batch7", "Parts.txt", "P1" & vbTab & "Bolt" & vbTab & "9" & vbLf)
        Assert.Equal("", Errors(s))
        Assert.Equal("COMPLETED|Batch7|Imported 1 row(s)|(" & T & ")", App.Scalar("SELECT ImportStatus+'|'+ImportParam1+'|'+ResultMsg FROM tblMainImportSetup WHERE ImportID=N'NoSvc1'"))
        ' ProcessDate is set and the remark is IMPORTED only on rows the import has handled.
        Assert.Equal("IMPORTED", App.Scalar("SELECT ImportRemarks FROM tblImpTmp WHERE ImportID=@t AND ItemName=N'Bolt' AND ProcessDate IS NOT NULL", "@t", T))
    End Sub

    <Fact>
    Public Sub UploadsThatCannotBeImportedSayWhy()
        Setup("Err1", "ErrMod", "ItemCode|ItemName|Qty", "%Bad%", 0)
        ' The row count before the uploads proves that none of the refused uploads writes into
        ' tblImpTmp.
        Dim Before = CInt(App.Scalar("SELECT COUNT(*) FROM tblImpTmp"))
        Assert.Contains("<li>Unsupported import file format", Errors(Upload(Page & "ErrMod", "Bad.csv", "A,B,C")))
        ' One field against a three-column definition: the reply names the import ID and reports
        ' the column counts.
        Dim e = Errors(Upload(Page & "ErrMod", "Bad.txt", "A1" & vbTab & "Widget" & vbLf))
        Assert.Contains("<li>No matching sheets to import-details:", e)
        Assert.Contains("Err1: No match for fields", e)
        Assert.Contains("Sheet # of columns do not match (Excel 2 cols vs. import definition 3 cols)", e)
        ' A Mods value containing "../" is refused with this message.
        Assert.Contains("<li>Invalid import file name.</li>", Errors(Upload(Page & "../ErrMod", "Bad.txt", "A1" & vbTab & "W" & vbTab & "1")))
        Assert.Equal(Before, CInt(App.Scalar("SELECT COUNT(*) FROM tblImpTmp")))
        ' The failures leave the setup row's status as it was set up, empty.
        Assert.Equal("", App.Scalar("SELECT ImportStatus FROM tblMainImportSetup WHERE ImportID=N'Err1'"))
    End Sub
End Class
