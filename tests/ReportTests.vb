Imports System.Text.RegularExpressions

''' <summary>The report pages, the print and Crystal fetch routes (through the services stand-in) and ReportCrystal.</summary>
<Collection("App")>
Public Class ReportTests
    ''' <summary>
    ''' The fixture is shared by the whole "App" collection, so rows inserted here stay in its
    ''' database for later tests; each test therefore uses its own IDs, and takes counts such as
    ''' logs or queue size before acting and compares against them.
    ''' </summary>
    Private ReadOnly App As AppFixture

    Public Sub New(App As AppFixture)
        Me.App = App
    End Sub

    ''' <summary>
    ''' Inserts one tblMainReports row. ReportName reuses the ID, and Description becomes "About "
    ''' &amp; ID, which the viewer's title check relies on. Omitted optionals are stored as empty
    ''' strings, not NULL, and DispOrder is always 0. The order of the optional arguments is Cat,
    ''' Popup, Target, Tmpl, so skipped positions matter at the call sites.
    ''' </summary>
    Private Sub Report(ID As String, Type As String, Src As String, Optional Cat As String = "", Optional Popup As String = "", Optional Target As String = "", Optional Tmpl As String = "")
        App.Scalar("INSERT INTO tblMainReports (ReportID, ReportName, Description, Target, DisplayCategory, ReportSrc, PrintTemplateID, ReportType, PopupParams, DispOrder) VALUES (@i, @i, @d, @t, @c, @s, @m, @y, @p, 0)",
                   "@i", ID, "@d", "About " & ID, "@t", Target, "@c", Cat, "@s", Src, "@m", Tmpl, "@y", Type, "@p", Popup)
    End Sub

    ' Fetches a job's URL until its service has written the PDF (the page answers "Please wait..." until then).
    Private Function Fetch(s As WebClientSession, Url As String) As HttpResponseMessage
        ' Tries up to 60 times, 500 ms apart, which is about 30 seconds. It returns the first
        ' response whose body does not begin with "Please wait", and the session's LastBody then
        ' holds that body for the caller's asserts.
        For i As Integer = 1 To 60
            Dim r = s.Get(Url)
            If Not s.LastBody.StartsWith("Please wait") Then Return r
            Threading.Thread.Sleep(500)
        Next
        ' Reaching this means the job never left the waiting state. The last body is put in the
        ' message to show which wait text was stuck.
        Throw New Exception("still waiting: " & s.LastBody)
    End Function

    ' The first row's columns, joined by "|".
    Private Function Row(SQL As String, ParamArray Args() As Object) As String
        ' Opens its own connection rather than going through App.Scalar, so that it can read every
        ' column of a row.
        Using cn As New SqlClient.SqlConnection(App.ConnStr), cmd As New SqlClient.SqlCommand(SQL, cn)
            ' Args alternate parameter name and value. The loop stops at Length - 2, so an odd
            ' trailing item is ignored.
            For i As Integer = 0 To Args.Length - 2 Step 2 : cmd.Parameters.AddWithValue(CStr(Args(i)), Args(i + 1)) : Next
            cn.Open()
            Using r = cmd.ExecuteReader()
                ' Returns Nothing when there is no row. A NULL column turns into "" through
                ' DBNull.ToString, and a bit column reads "True" or "False", which is why the
                ' expected strings contain runs of bars and those words.
                Return If(r.Read(), String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) r(i).ToString())), Nothing)
            End Using
        End Using
    End Function

    ' The download errors logged so far.
    Private Function DownloadErrors() As Integer
        ' Counted before and after a download to prove that a successful fetch added no "Exception
        ' in DL file" log row.
        Return CInt(App.Scalar("SELECT COUNT(*) FROM tblMainLogs WHERE Details LIKE N'Exception in DL file%'"))
    End Function

    Private Function Msg(s As WebClientSession) As String
        ' Takes the text of the lblMsg element up to its first tag and HTML-decodes it. If the
        ' element is missing, the failed match yields "".
        Return Net.WebUtility.HtmlDecode(Regex.Match(s.LastBody, "id=""lblMsg""[^>]*>([^<]*)<").Groups(1).Value)
    End Function

    ''' <summary>
    ''' Builds the form from name/value pairs; a repeated name keeps its last value. The tests call
    ''' it right after a Get of the same page.
    ''' </summary>
    Private Function Post(s As WebClientSession, ParamArray kv() As String) As HttpResponseMessage
        Dim f As New Dictionary(Of String, String)
        For i As Integer = 0 To kv.Length - 2 Step 2 : f(kv(i)) = kv(i + 1) : Next
        Return s.PostBack(f)
    End Function

    <Fact>
    Public Sub ReportHomeListsTheLoginsReportsOfACategoryWithEachTypesLink()
        App.Scalar("INSERT INTO tblMainReportCategories (Category, CategoryName, CategoryCSS, CategoryOrder) VALUES (N'H8', N'Home eight', N'catcss', 1)")
        ' Each ReportType gets its own link shape. An empty type goes to ReportMain.aspx, URL uses
        ' ReportSrc as the href, Crystal goes to ReportCrystal.aspx, and Crystal2 goes to the
        ' parameter widget with a URL-encoded define address.
        Report("H8Default", "", "", "H8")
        Report("H8Url", "URL", "http://example.test/r", "H8")
        Report("H8Crystal", "Crystal", "LoginList.rpt", "H8")
        Report("H8Crystal2", "Crystal2", "LoginList.rpt", "H8")
        ' PopupParams "320|240|0|1|1": its first two fields become the window.open width and
        ' height that are checked below.
        Report("H8Export", "ExportWebPartID", "WP8", "H8", "320|240|0|1|1")
        ' Cat is H8, Popup is skipped, and Target is "|nobody|". This report must not appear for
        ' the signed-in login.
        Report("H8Hidden", "", "", "H8", , "|nobody|")
        Dim s = App.SignedIn()
        s.Get("Reports/ReportHome.aspx?RptCat=H8")
        Assert.Contains("<span class=""catcss"">Home eight</span>", s.LastBody)
        Assert.Contains("href=""/SyveVex/Reports/ReportMain.aspx?RID=H8Default""", s.LastBody)
        Assert.Contains("href=""http://example.test/r""", s.LastBody)
        Assert.Contains("href=""/SyveVex/Reports/ReportCrystal.aspx?RID=H8Crystal""", s.LastBody)
        Assert.Contains("/SyveVex/BCMain/basepg.htm?widgets=Widgets/ExportParamInput.bcw.htm&DefineURL=..%2FReports%2FReportCrystal.aspx%3FRID%3DH8Crystal2%26OutputFormat%3Ddefine", s.LastBody)
        Assert.Matches("onclick=""var H8Export=window.open\('/SyveVex/BCMain/basepg.htm[^']*ExportWebPartID=WP8[^']*','H8Export','width=320,height=240", s.LastBody)
        Assert.DoesNotContain("H8Hidden", s.LastBody)
        ' A category with no visible reports for this login gives the "You have no reports." text.
        s.Get("Reports/ReportHome.aspx?RptCat=None8")
        Assert.Contains("You have no reports.", s.LastBody)
    End Sub

    <Fact>
    Public Sub GenReportRendersTheTemplateWithTheStoredParametersOfItsOwnLogin()
        ' The Init query T runs with p1 escaped as a number. Stored p1 is 2, so G <= 2 keeps all
        ' three rows. In the repeater, rowindex counts from 1, csv quotes "b,c", and dbl|0.00
        ' renders 1234.5 as 1234.50. The [G..] marker appears only on rows 1 and 3, where T.G
        ' changes from the row before.
        Report("G8", "", "<!--<Init><Query|T>SELECT * FROM (SELECT 1 AS G, N'a' AS N, 1234.5 AS Amt UNION ALL SELECT 1, N'b,c', 2 UNION ALL SELECT 2, N'd', 0) X WHERE G <= {{global.p1|sql|num}}</Query></Init>-->" &
               "<!--<Repeater|{{T}}>--><!--<VisiblePR|{{T.G}}>-->[G{{T.G}}]<!--</VisiblePR>-->{{T.rowindex}}:{{T.N|csv}}={{T.Amt|dbl|0.00}};<!--</Repeater>-->|{{T.rowcount}}|{{global.p2|sql|str}}|" &
               "<!--<Visible|{{global.p3}}>-->V<!--</Visible>--><!--<!Visible|{{global.p4}}>-->NV<!--</!Visible>--><!--<VisibleNZ|{{global.p5}}>-->NZ<!--</VisibleNZ>--><!--<VisibleZ|{{global.p6}}>-->Z<!--</VisibleZ>-->" &
               "|{{global.p7|dte|yyyy-MM-dd}}|{{global.p8||||enc_an|K8|IV8}}|{{global.p9|int|Num2Text}}|{{global.loginid}}")
        ' The bar-separated values are p1 to p9. O'Hara passes through sql|str as 'O''Hara'. p3
        ' "x" shows V, p4 "" shows NV, p5 0 hides NZ and p6 0 shows Z, which gives "VNVZ". p7 is
        ' cut to yyyy-MM-dd. p9 12 becomes "TWELVE   ". The 2-g8 key holds the same values under
        ' another login's prefix.
        App.Scalar("INSERT INTO tblMainTempStore (KeyValue, DataValue) VALUES (N'1-g8', @v); INSERT INTO tblMainTempStore (KeyValue, DataValue) VALUES (N'2-g8', @v)", "@v", "2|O'Hara|x||0|0|2024-02-29 10:00|secret|12")
        Dim s = App.SignedIn()
        ' The encrypted p8 is produced with the same class and key pair as the template's enc_an
        ' arguments, so both sides must agree.
        Dim Expected = "[G1]1:a=1234.50;2:""b,c""=2.00;[G2]3:d=0.00;|3|'O''Hara'|VNVZ|2024-02-29|" & New SyveVex.cTripleDES("K8", "IV8").EncryptToAlphaNum("secret") & "|TWELVE   |1"
        s.Get("Reports/GenReport.aspx?RID=G8&PKey=1-g8")
        Assert.Equal(Expected, s.LastBody)
        ' Output=xls sends the same text as an attachment named after the RID. The body may start
        ' with a byte-order mark, which is stripped before comparing.
        Dim r = s.Get("Reports/GenReport.aspx?RID=G8&PKey=1-g8&Output=xls")
        Assert.Equal("attachment; filename=""G8.xls""", r.Content.Headers.ContentDisposition.ToString())
        Assert.Equal(Expected, s.LastBody.TrimStart(ChrW(&HFEFF)))
        ' Another login's parameters, no parameters, no report: nothing.
        For Each Query In {"RID=G8&PKey=2-g8", "RID=G8", "PKey=1-g8"}
            s.Get("Reports/GenReport.aspx?" & Query)
            Assert.Equal("", s.LastBody)
        Next
    End Sub

    <Fact>
    Public Sub TestReportShowsTheReportAsHtmlAndPrintsItThroughThePrintService()
        ' TemplateCode is empty; only the template's existence matters for the PDF route.
        App.Scalar("INSERT INTO tblPrintTemplates (TemplateID, TemplateName, TemplateCode) VALUES (N'T8', N'Test eight', N'')")
        ' The seventh argument is the print template, so the queued job must carry T8.
        Report("TR8", "", "<!--<Init><Query|L>SELECT LoginName FROM tblSecLogins WHERE LoginID={{global.p1|sql|num}}</Query></Init>--><b>{{L.LoginName}}</b>{{global.p2}}[{{global.p3}}]", , , , "T8")
        Dim s = App.SignedIn()
        s.Get("Reports/TestReport.aspx")
        ' Reads the txtCnn input's value regardless of the order of its attributes and decodes it
        ' so it can be posted back unchanged.
        Dim Cnn = Net.WebUtility.HtmlDecode(Regex.Match(s.LastBody, "<input[^>]*value=""([^""]*)""[^>]*name=""txtCnn""").Groups(1).Value)
        ' The page carries no connection string, and the report runs on the application's database all the same.
        Assert.Equal("", Cnn)
        ' As it stands: no HTML encoding, no blank filler.
        Post(s, "iddlReports", "TR8", "txtCnn", Cnn, "txtP1", "1", "txtP2", "Red gadget & co", "btnHTML", "HTML")
        ' p3 is not posted and renders as []. The report output comes before the page's own
        ' markup.
        Assert.StartsWith("<b>admin</b>Red gadget & co[]<!DOCTYPE", s.LastBody)
        s.Get("Reports/TestReport.aspx")
        Post(s, "iddlReports", "TR8", "txtCnn", Cnn, "txtP1", "1", "btnPDF", "PDF")
        ' The \1 backreference requires the job ID to be the same in the variable name, the path
        ' and the file name of the absolute FetchJob URL.
        Dim m = Regex.Match(s.LastBody, "^<SCRIPT>var Job(\d+)=window.open\('(http://[^']*/SyveVex/Print/FetchJob/\1/\1\.pdf)'")
        Assert.True(m.Success, s.LastBody)
        Assert.Equal("T8", App.Scalar("SELECT TemplateID FROM tblPrintQueue WHERE PrintJobID=@j", "@j", CInt(m.Groups(1).Value)))
        Dim r = Fetch(s, m.Groups(2).Value)
        Assert.Equal("application/pdf", r.Content.Headers.ContentType.MediaType)
        Assert.StartsWith("%PDF", s.LastBody)
        ' Without a print template.
        App.Scalar("INSERT INTO tblMainReports (ReportID, ReportName, ReportSrc) VALUES (N'TN8', N'TN8', N'<p>x</p>')")
        s.Get("Reports/TestReport.aspx")
        Post(s, "iddlReports", "TN8", "txtCnn", Cnn, "btnPDF", "PDF")
        Assert.Equal("Current overloaded function requires a valid TemplateID", Msg(s))
    End Sub

    <Fact>
    Public Sub ReportEditorSavesLoadsUpdatesAndDeletesAReport()
        App.Scalar("INSERT INTO tblMainReportCategories (Category, CategoryName, CategoryOrder) VALUES (N'E8', N'Edit eight', 2)")
        App.Scalar("INSERT INTO tblPrintPapers (PaperID, PaperName) VALUES (88, N'Paper eight')")
        App.Scalar("INSERT INTO tblPrintTemplates (TemplateID, TemplateName, TemplateCode) VALUES (N'E8T', N'Edit eight', N'')")
        ' RN8 has NULL print template and landscape, which the later load check depends on.
        App.Scalar("INSERT INTO tblMainReports (ReportID, ReportName, ReportSrc, PrintTemplateID, PrintLandscape) VALUES (N'RN8', N'RN8', N'', NULL, NULL)")
        Dim s = App.SignedIn()
        s.Get("Reports/ReportEditor.aspx")
        ' A blank ID is rejected with the editor's generic save message.
        Post(s, "txtReportID", "", "btnUpdate", "Save")
        Assert.StartsWith("An unidentified error occurred while trying to save report.", Msg(s))
        Post(s, "txtReportID", "RE8", "txtReportName", "Edit me", "txtDescription", "d", "rblReportType", "URL", "iddlDispCat", "E8", "iddlPaper", "88",
             "chkLandscape", "on", "txtScale", "87.5", "txtDispOrder", "3", "txtReportHTML", "<p>it's ""new""</p>", "btnUpdate", "Save")
        Assert.Equal("Report saved.", Msg(s))
        ' After the save, the report list in the page already offers RE8.
        Assert.Contains("<option value=""RE8"">RE8</option>", s.LastBody)
        s.Get("Reports/ReportEditor.aspx")
        Post(s, "iddlReports", "RE8", "btnLoad", "Load")
        Assert.Contains("value=""87.5""", s.LastBody)
        ' The textarea holds the source HTML-encoded, with the apostrophe as &#39; and the quotes
        ' as &quot;.
        Assert.Contains("&lt;p&gt;it&#39;s &quot;new&quot;&lt;/p&gt;</textarea>", s.LastBody)
        ' The alternatives accept checked before or after value in the rendered radio button.
        Assert.Matches("value=""URL"" checked=""checked""|checked=""checked""[^>]*value=""URL""", s.LastBody)
        Post(s, "iddlReports", "RE8", "txtReportHTML", "<p>changed</p>", "chkLandscape", "on", "btnUpdate", "Save")
        Assert.Equal("Report saved.", Msg(s))
        ' Paper and type were not posted in the second save, yet they read back as 88 and URL.
        Assert.Equal("<p>changed</p>|88|True|URL", Row("SELECT ReportSrc, PrintPaperID, PrintLandscape, ReportType FROM tblMainReports WHERE ReportID=N'RE8'"))
        ' A report without print settings, loaded while the form shows another's, shows none of them.
        Post(s, "iddlReports", "RN8", "iddlTemplates", "E8T", "chkLandscape", "on", "btnLoad", "Load")
        Assert.DoesNotMatch("selected=""selected"" value=""E8T""|checked=""checked""[^>]*name=""chkLandscape""|name=""chkLandscape""[^>]*checked", s.LastBody)
        Post(s, "iddlReports", "RE8", "btnDel", "Delete")
        Assert.Equal("Report RE8 deleted.", Msg(s))
        Assert.Null(App.Scalar("SELECT ReportID FROM tblMainReports WHERE ReportID=N'RE8'"))
    End Sub

    <Fact>
    Public Sub PageTemplateEditorSavesLoadsUpdatesAndDeletesATemplate()
        Dim s = App.SignedIn()
        s.Get("Reports/ReportPageTmplEditor.aspx")
        ' A blank template ID is rejected with a message prefix specific to this editor.
        Post(s, "txtPageTmplID", "", "btnUpdate", "Save")
        Assert.StartsWith("An unidentified error occurred while trying to save data.", Msg(s))
        Post(s, "txtPageTmplID", "PT8", "txtDescription", "Page eight", "txtIncHTML", "<div>head</div>", "txtIncCSS", "b{color:red}", "btnUpdate", "Save")
        Assert.Equal("Page Template saved.", Msg(s))
        s.Get("Reports/ReportPageTmplEditor.aspx")
        Post(s, "iddlPageTmpls", "PT8", "btnLoad", "Load")
        Assert.Contains("&lt;div&gt;head&lt;/div&gt;</textarea>", s.LastBody)
        Post(s, "iddlPageTmpls", "PT8", "txtIncCSS", "i{}", "btnUpdate", "Save")
        Assert.Equal("i{}", App.Scalar("SELECT IncludeCSS FROM tblMainReportPageTmpl WHERE PageTemplateID=N'PT8'"))
        Post(s, "iddlPageTmpls", "PT8", "btnDel", "Delete")
        Assert.Equal("Page Template PT8 deleted.", Msg(s))
        ' After the delete, the dropdown no longer offers PT8.
        Assert.DoesNotContain("value=""PT8""", s.LastBody)
    End Sub

    <Fact>
    Public Sub PrintTemplateEditorSavesLoadsReplacesAndDeletesATemplate()
        Dim s = App.SignedIn()
        s.Get("Print/PrintTmplEditor.aspx")
        ' An empty name with a valid ID is enough to make the save fail.
        Post(s, "txtTemplateID", "P8", "txtTemplateName", "", "btnUpdate", "Save")
        Assert.StartsWith("An unidentified error occurred while trying to save template.", Msg(s))
        Post(s, "txtTemplateID", "P8", "txtTemplateName", "Print eight", "txtTemplateCode", "<hr/>{{body}}", "btnUpdate", "Save")
        Assert.Equal("Template saved.", Msg(s))
        s.Get("Print/PrintTmplEditor.aspx")
        Post(s, "iddlTemplates", "P8", "btnLoad", "Load")
        Assert.Contains("value=""Print eight""", s.LastBody)
        Assert.Contains("&lt;hr/&gt;{{body}}</textarea>", s.LastBody)
        Post(s, "iddlTemplates", "P8", "txtTemplateCode", "<p/>", "btnUpdate", "Save")
        Assert.Equal("<p/>", App.Scalar("SELECT TemplateCode FROM tblPrintTemplates WHERE TemplateID=N'P8'"))
        Post(s, "iddlTemplates", "P8", "btnDel", "Delete")
        Assert.Equal("Template P8 deleted.", Msg(s))
        Assert.Null(App.Scalar("SELECT TemplateID FROM tblPrintTemplates WHERE TemplateID=N'P8'"))
    End Sub

    <Fact>
    Public Sub PrintRequestQueuesAUrlAndHtmlTextWithAndWithoutATemplate()
        App.Scalar("INSERT INTO tblPrintTemplates (TemplateID, TemplateName, TemplateCode) VALUES (N'Q8', N'Request eight', N'')")
        Report("PQ8", "Crystal", "LoginList.rpt")
        ' The same Crystal address with typed parameters is used in the ReportCrystal tests. Here
        ' it is queued as a URL to print.
        Dim s = App.SignedIn(), Url = "Reports/ReportCrystal.aspx?RID=PQ8&FromID=1&AsOf=2024-02-29&AsOf_DT=dt&OutputFormat=html"
        Dim Jobs As New List(Of String)
        ' There are four requests: a URL printed with impersonation, a relative URL with template
        ' and CSS, plain HTML, and HTML with template, page header, landscape and impersonation.
        For Each f In {({"txtURL", Url, "chkImp", "on", "Button1", "Print URL"}), ({"txtURL", "/AnnoucePanel.aspx", "iddlTemplates", "Q8", "txtIncCSS", "b{}", "Button1", "Print URL"}),
                       ({"txtHTML", "<p>Plain</p>", "Button2", "Print HTML"}), ({"txtHTML", "<p>Framed</p>", "iddlTemplates", "Q8", "txtIncHTML", "<h1>Top</h1>", "chkLand", "on", "chkImp", "on", "Button2", "Print HTML"})}
            s.Get("Print/PrintRequest.aspx")
            Post(s, f)
            ' An empty string is recorded if the response is not the job script, and the CInt
            ' conversions below then fail.
            Jobs.Add(Regex.Match(s.LastBody, "^<SCRIPT>var Job(\d+)=").Groups(1).Value)
        Next
        ' LEN(ImpKey) is 32 for the jobs posted with chkImp and 0 for the others. A NULL would
        ' read as empty, so those others hold an empty key.
        Dim Q = "SELECT InputURL, InputHTMLText, TemplateID, IncludePageHTML, IncludeCSS, Landscape, LEN(ImpKey) FROM tblPrintQueue WHERE PrintJobID=@j"
        Assert.Equal(App.BaseUrl & Url & "|||||False|32", Row(Q, "@j", CInt(Jobs(0))))
        ' The relative "/AnnoucePanel.aspx" is stored made absolute with the application's base
        ' URL.
        Assert.Equal(App.BaseUrl & "AnnoucePanel.aspx||Q8||b{}|False|0", Row(Q, "@j", CInt(Jobs(1))))
        Assert.Equal("|<p>Plain</p>||||False|0", Row(Q, "@j", CInt(Jobs(2))))
        Assert.Equal("|<p>Framed</p>|Q8|<h1>Top</h1>||True|32", Row(Q, "@j", CInt(Jobs(3))))
        ' Fetch waits on each job in turn, so all four PDFs must finish within each one's
        ' 30-second polling window.
        Dim Pdfs = Jobs.Select(Function(j) Fetch(s, "Print/FetchJob/" & j & "/" & j & ".pdf").Content.ReadAsByteArrayAsync().Result).ToList()
        For Each p In Pdfs
            Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(p, 0, 4))
        Next
        ' The impersonated job's page was fetched signed in as the requesting login.
        Assert.Contains("@MyLoginID: 1", LibraryTests.Poppler("pdftotext", Pdfs(0)))
        s.Get("Print/PrintRequest.aspx")
        ' With neither a URL nor HTML posted, nothing is queued and a message is shown.
        Post(s, "Button2", "Print HTML")
        Assert.Equal("Please specify URL/HTMLText to print!", Msg(s))
        ' An address outside the application is not printed.
        Dim Count = App.Scalar("SELECT COUNT(*) FROM tblPrintQueue")
        s.Get("Print/PrintRequest.aspx")
        ' Swapping the application segment of the base URL gives an address on the same host but
        ' outside the application.
        Post(s, "txtURL", App.BaseUrl.Replace("/SyveVex/", "/Other/") & "Page.aspx", "Button1", "Print URL")
        Assert.Equal("Only addresses of this application can be printed.", Msg(s))
        Assert.Equal(Count, App.Scalar("SELECT COUNT(*) FROM tblPrintQueue"))
    End Sub

    <Fact>
    Public Sub FetchJobWaitsWithTheQueuePositionThenSendsThePdfAndDropsTheImpersonationKey()
        ' Marks every pending job as processed, so the queue positions below count only this
        ' test's two jobs.
        App.Scalar("UPDATE tblPrintQueue SET ProcessedDate=GETDATE() WHERE ProcessedDate IS NULL")
        Dim Logged = DownloadErrors()
        ' The key expires a day later, so it is still valid when B is fetched. Its removal after
        ' the download is checked further down.
        App.Scalar("INSERT INTO tblSecImpersonationKeys (ImpKey, LoginID, ExpiresOn) VALUES (N'imp8', 1, GETDATE()+1)")
        ' SCOPE_IDENTITY returns a decimal, hence CInt. PaperID 7 is given directly, without a
        ' template.
        Dim A = CInt(App.Scalar("INSERT INTO tblPrintQueue (SessionID, InputHTMLText, PaperID) VALUES (N'x', N'<p>A</p>', 7); SELECT SCOPE_IDENTITY()"))
        Dim B = CInt(App.Scalar("INSERT INTO tblPrintQueue (SessionID, InputHTMLText, PaperID, ImpKey) VALUES (N'x', N'<p>B</p>', 7, N'imp8'); SELECT SCOPE_IDENTITY()"))
        ' The client is not signed in; the job ID in the path is all the route needs.
        Dim s = App.NewClient()
        s.Get("Print/FetchJob/" & A & "/a.pdf")
        ' Nothing is ahead of A: the wait text has a 3-second refresh. With one job ahead, B's
        ' refresh below is 4.
        Assert.Equal("Please wait... currently processing your print request.<META HTTP-EQUIV=Refresh CONTENT='3; URL='>", s.LastBody)
        ' One job ahead: the page wakes the print service, which then makes both PDFs.
        s.Get("Print/FetchJob/" & B & "/b.pdf")
        Assert.Equal("Please wait... there is 1 job currently ahead of you in the print queue.<META HTTP-EQUIV=Refresh CONTENT='4; URL='>", s.LastBody)
        Dim r = Fetch(s, "Print/FetchJob/" & B & "/b.pdf")
        ' Inline disposition, with the file name built from "Print" and the job ID in RFC 5987
        ' UTF-8 form.
        Assert.Equal("inline; filename*=UTF-8''Print" & B & ".pdf", String.Join("", r.Content.Headers.GetValues("Content-Disposition")))
        Assert.StartsWith("%PDF", s.LastBody)
        Assert.Null(App.Scalar("SELECT ImpKey FROM tblSecImpersonationKeys WHERE ImpKey=N'imp8'"))
        ' The three failures are told apart by code. A processed job whose file does not exist
        ' gives Err 1, an unknown ID gives Err 2, and ID 0 gives Err 3.
        Dim Gone = CInt(App.Scalar("INSERT INTO tblPrintQueue (SessionID, OutputFile, ProcessedDate) VALUES (N'x', N'/nowhere/x.pdf', GETDATE()); SELECT SCOPE_IDENTITY()"))
        For Each c In {({Gone.ToString(), "Err 1"}), ({"999999", "Err 2"}), ({"0", "Err 3"})}
            s.Get("Print/FetchJob/" & c(0) & "/x.pdf")
            Assert.Equal(c(1) & " - Invalid print job number or print job has expired.", s.LastBody)
        Next
        ' The good download logged no error.
        Assert.Equal(Logged, DownloadErrors())
    End Sub

    <Fact>
    Public Sub FetchExtCrystalRptWaitsThenSendsTheCrystalServicesPdf()
        ' Clears the Crystal queue of pending jobs so that A starts at the front and B has exactly
        ' one job ahead.
        App.Scalar("UPDATE tblCRJobQueue SET ProcessedDate=GETDATE() WHERE ProcessedDate IS NULL")
        Dim Logged = DownloadErrors()
        ' OutputFile starts empty. A points at an existing page and B at a missing one.
        Dim A = CInt(App.Scalar("INSERT INTO tblCRJobQueue (ReportURL, SessionID, OutputFile) VALUES (@u, N'x', N''); SELECT SCOPE_IDENTITY()", "@u", App.BaseUrl & "AnnoucePanel.aspx"))
        Dim B = CInt(App.Scalar("INSERT INTO tblCRJobQueue (ReportURL, SessionID, OutputFile) VALUES (@u, N'x', N''); SELECT SCOPE_IDENTITY()", "@u", App.BaseUrl & "NoSuchPage8.aspx"))
        Dim s = App.NewClient()
        s.Get("Print/FetchExtCrystalRpt/" & A & "/a.pdf")
        Assert.Equal("Please wait... currently processing your Crystal Report request.<META HTTP-EQUIV=Refresh CONTENT='3; URL='>", s.LastBody)
        s.Get("Print/FetchExtCrystalRpt/" & B & "/b.pdf")
        Assert.Equal("Please wait... there is 1 job currently ahead of you in the Crystal Report queue.<META HTTP-EQUIV=Refresh CONTENT='4; URL='>", s.LastBody)
        Assert.Equal("application/pdf", Fetch(s, "Print/FetchExtCrystalRpt/" & A & "/a.pdf").Content.Headers.ContentType.MediaType)
        Assert.StartsWith("%PDF", s.LastBody)
        ' The service could not fetch B's page: processed without a file.
        For Each c In {({B.ToString(), "Err 1"}), ({"999999", "Err 2"}), ({"x", "Err 3"})}
            ' Fetch is used instead of Get because B may still be waiting when the loop reaches
            ' it. A non-numeric ID gives Err 3.
            Fetch(s, "Print/FetchExtCrystalRpt/" & c(0) & "/x.pdf")
            Assert.Equal(c(1) & " - Invalid Crystal Report job number or Crystal Report job has expired.", s.LastBody)
        Next
        ' The good download logged no error.
        Assert.Equal(Logged, DownloadErrors())
    End Sub

    <Fact>
    Public Sub ReportCrystalWritesEachOutputFormat()
        Report("CR8", "Crystal", "LoginList.rpt")
        Dim s = App.SignedIn()
        Dim Q = "Reports/ReportCrystal.aspx?RID=CR8&FromID=1&AsOf=2024-02-29&AsOf_DT=dt&OutputFormat="
        Dim Table = "<table border=""1""><tr><th>LoginID</th><th>LoginName</th><th>DispName</th><th>Me</th></tr><tr><td>1</td><td>admin</td><td>Test Administrator</td><td>*</td></tr></table>"
        ' Each format goes to its export type.
        For Each f In {({"html", "text/html"}), ({"htm", "text/html"}), ({"pdf", "application/pdf"}), ({"xls", "application/vnd.ms-excel"}), ({"xls_r", "application/vnd.ms-excel"}),
                       ({"doc", "application/msword"}), ({"csv", "text/csv"}), ({"xml", "text/xml"})}
            ' xls and xls_r share one media type, and html and htm share another.
            Assert.Equal(f(1), s.Get(Q & f(0)).Content.Headers.ContentType.MediaType)
        Next
        s.Get(Q & "define")
        ' The define output is JSON with RetVal 0 and the report's parameters in order: FromID
        ' with its prompt, AsOf as a date, then OutputFormat.
        Assert.Matches("""RetVal"":0.*""Name"":""FromID"".*""Prompt"":""From login ID"".*""Name"":""AsOf"",""DataType"":""date"".*""Name"":""OutputFormat""", s.LastBody)
        ' The MyLoginID parameter, filled from the session, is not offered as a prompt.
        Assert.DoesNotContain("MyLoginID", s.LastBody)
        ' The viewer: the report as a table in the page, titled with the report's description.
        s.Get("Reports/ReportCrystal.aspx?RID=CR8&FromID=1&AsOf=2024-02-29&AsOf_DT=dt")
        Assert.Matches("<title>\s*About CR8\s*</title>", s.LastBody)
        Assert.Contains("<div id=""CR8""><h2>Login list</h2>", s.LastBody)
        Assert.Contains(Table & "</div>", s.LastBody)
    End Sub

    <Fact>
    Public Sub ReportCrystalTakesTypedOrJsonParametersAndLogsEveryRequest()
        Report("CP8", "Crystal", "LoginList.rpt")
        Report("CM8", "Crystal", "NoSuchFile8.rpt")
        Dim s = App.SignedIn()
        ' Counts the log rows written by login 1 for one RID, matching category, exact Details
        ' text and severity 200. Each request below adds one row.
        Dim Logged = Function(RID As String) CInt(App.Scalar("SELECT COUNT(*) FROM tblMainLogs WHERE LogBy=1 AND LogModuleCategory=N'CR Report' AND Details=@d AND NotifySeverityLvl=200", "@d", "Process CR|" & RID & "|"))
        ' @@LoginID as an int, getdate as a date.
        s.Get("Reports/ReportCrystal.aspx?RID=CP8&FromID=@@LoginID&FromID_DT=int&AsOf=getdate&AsOf_DT=dt&OutputFormat=html")
        Assert.Matches("FromID: 1<br>AsOf: \S*" & Now.Year & " [\d:]+<br>", s.LastBody)
        ' Parameters can also arrive as one JSON object in the "data" form field, OutputFormat
        ' included. With FromID 2 the CSV holds only the header line.
        Dim r = s.Client.PostAsync("Reports/ReportCrystal.aspx?RID=CP8", New FormUrlEncodedContent(New Dictionary(Of String, String) From {
            {"data", "{""OutputFormat"":""csv"",""FromID"":""2"",""AsOf"":""2024-01-02"",""AsOf_DT"":""dt""}"}})).Result
        Assert.Equal("LoginID,LoginName,DispName,Me" & vbCrLf, r.Content.ReadAsStringAsync().Result)
        s.Get("Reports/ReportCrystal.aspx?RID=CP8&FromID=1&OutputFormat=csv")
        ' Without OutputFormat, a missing parameter produces the input form shown next instead of
        ' this text.
        Assert.StartsWith("Missing Param(s): AsOf", s.LastBody)
        ' The viewer asks for the missing value and shows the report once it is posted back.
        s.Get("Reports/ReportCrystal.aspx?RID=CP8&FromID=1")
        ' The form keeps the AsOf_DT type in a hidden field, so the posted date is typed the same
        ' way as in the query string.
        Assert.Contains("<label>As of <input name=""AsOf""></label><input type=""hidden"" name=""AsOf_DT"" value=""dt"">", s.LastBody)
        Post(s, "AsOf", "2024-03-04")
        Assert.Contains("<td>admin</td>", s.LastBody)
        s.Get("Reports/ReportCrystal.aspx?RID=Nope8")
        Assert.Equal("Could not find report (ReportID: Nope8) or you do not have permission to run this report.", s.LastBody)
        s.Get("Reports/ReportCrystal.aspx?RID=CM8&OutputFormat=csv")
        Assert.StartsWith("Report Path for ReportID CM8 incorrectly configured.", s.LastBody)
        ' There are five requests for CP8: the typed html request, the JSON post, the csv with a
        ' missing parameter, the viewer form and its post-back.
        Assert.Equal(5, Logged("CP8"))
        ' The unknown RID and the bad path each still log their request once.
        Assert.Equal(1, Logged("Nope8"))
        Assert.Equal(1, Logged("CM8"))
    End Sub
End Class
