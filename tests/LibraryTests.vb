Imports System.Text.RegularExpressions

''' <summary>The library calls no page reaches (clsPDFSharpHelper, modBarcode, spreads and column set-up, print and Crystal
''' requests, text helpers), through the example Examples/LibraryCalls.ashx.
''' PDFs are read back with poppler (pdfinfo, pdftotext), bar codes with ZXing.</summary>
<Collection("App")>
Public Class LibraryTests
    Private ReadOnly App As AppFixture
    ''' <summary>
    ''' Created when the class loads, in a fixed subfolder of the system temp path. Tests write
    ''' templates and images here and read saved PDFs back from here, so the handler must use the
    ''' same folder.
    ''' </summary>
    Private Shared ReadOnly Dir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "SyveVex")).FullName

    Public Sub New(App As AppFixture)
        Me.App = App
    End Sub

    ''' <summary>
    ''' Uses a fresh client with no sign-in, and returns the whole response so tests can check
    ''' headers and status codes.
    ''' </summary>
    Private Function Fetch(Query As String) As HttpResponseMessage
        Return App.NewClient().Client.GetAsync("Examples/LibraryCalls.ashx?" & Query).Result
    End Function

    Private Function Body(Query As String) As String
        Return Fetch(Query).Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>
    ''' Writes the bytes to a temp file and runs the tool on it; pdftotext gets "-" so its text goes
    ''' to stdout. Stderr is appended to stdout, so errors such as "Incorrect password" reach the
    ''' caller. Friend Shared so other test classes can use it.
    ''' </summary>
    Friend Shared Function Poppler(Tool As String, Pdf As Byte(), Optional Args As String = "") As String
        Dim f As String = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(f, Pdf)
        Dim psi As New ProcessStartInfo(Tool, Args & " " & f & If(Tool = "pdftotext", " -", "")) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .StandardOutputEncoding = Text.Encoding.UTF8}
        Using p As Process = Process.Start(psi)
            Poppler = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            p.WaitForExit()
        End Using
        IO.File.Delete(f)
    End Function

    ''' <summary>A word's left and right edge in pdftotext -bbox output.</summary>
    Private Shared Function Edges(Bbox As String, W As String) As Double()
        ' Returns xMin and xMax of the first match. A missing word gives {0, 0}, because Val("")
        ' is 0.
        Dim m = Regex.Match(Bbox, "xMin=""([\d.]+)"" yMin=""[\d.]+"" xMax=""([\d.]+)"" yMax=""[\d.]+"">" & W & "<")
        Return {Val(m.Groups(1).Value), Val(m.Groups(2).Value)}
    End Function

    <Fact>
    Public Sub APdfFromScratchCarriesItsTextAlignedAndIsSavedAsSent()
        Dim Name = Guid.NewGuid().ToString("N") & ".pdf"
        ' A random file name keeps runs apart. Save= makes the handler also write the PDF into Dir
        ' under that name.
        Dim r = Fetch("Call=PDF&Save=" & Name)
        Assert.Equal("application/pdf", r.Content.Headers.ContentType.MediaType)
        ' Without Download the PDF is served inline.
        Assert.Equal("inline", r.Content.Headers.ContentDisposition.DispositionType)
        Dim Pdf = r.Content.ReadAsByteArrayAsync().Result
        Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(Pdf, 0, 4))
        ' -f 1 -l 2 makes pdfinfo list the size of pages 1 and 2.
        Dim Info = Poppler("pdfinfo", Pdf, "-f 1 -l 2")
        Assert.Matches("Pages:\s+2\n", Info)
        Assert.Matches("Page\s+1 size:\s+595 x 842", Info)
        ' Page 1 is A4 portrait (595 × 842 points), page 2 Letter landscape (792 × 612).
        Assert.Matches("Page\s+2 size:\s+792 x 612", Info)
        Dim Txt = Poppler("pdftotext", Pdf)
        ' The euro and yen signs show that the text is embedded readably as Unicode. "Page 1 of 2"
        ' and "SHEET 1/2" show that page numbers are filled in once the total is known.
        For Each s In {"Library calls", "Prices: 12.50 € and ¥ 1000, laid out", "Aligned right", "Markup: bold words then plain", "SMALL CAPS LINE", "SHEET 1/2", "Page 1 of 2", "Page 2 of 2", "SHEET 2/2", "Second page"}
            Assert.Contains(s, Txt)
        Next
        ' The right-aligned line ends at its box's edge (60 + 475), the title is centred on the page (595 wide).
        Dim Box = Poppler("pdftotext", Pdf, "-bbox -f 1 -l 1")
        Assert.InRange(Edges(Box, "right")(1), 534, 536)
        ' The midpoint of "Library"'s left edge and "calls"' right edge must be 297.5 (595 / 2),
        ' give or take 1.
        Assert.InRange((Edges(Box, "Library")(0) + Edges(Box, "calls")(1)) / 2, 296.5, 298.5)
        Assert.Matches("Pages:\s+2\n", Poppler("pdfinfo", IO.File.ReadAllBytes(IO.Path.Combine(Dir, Name))))
        IO.File.Delete(IO.Path.Combine(Dir, Name))
    End Sub

    <Fact>
    Public Sub ATemplatePageIsClampedToTheTemplateAndTheDownloadIsLocked()
        Dim Name = Guid.NewGuid().ToString("N") & ".pdf"
        ' Saves a two-page PDF to serve as the template below.
        Fetch("Call=PDF&Save=" & Name)
        ' Page 9 is beyond the template's two pages. Download=1 switches to an attachment, and the
        ' passwords and NoPrint encrypt the result.
        Dim r = Fetch("Call=PDF&Template=" & Name & "&Page=9&Download=1&UserPassword=u1&OwnerPassword=o1&NoPrint=1")
        Assert.Equal("attachment", r.Content.Headers.ContentDisposition.DispositionType)
        Assert.Equal("application/octet-stream", r.Content.Headers.ContentType.MediaType)
        Dim Pdf = r.Content.ReadAsByteArrayAsync().Result
        IO.File.Delete(IO.Path.Combine(Dir, Name))
        ' Without the password pdftotext fails, and its stderr message is part of Poppler's
        ' result.
        Assert.Contains("Incorrect password", Poppler("pdftotext", Pdf))
        Assert.Matches("Encrypted:\s+yes \(print:no copy:yes change:yes", Poppler("pdfinfo", Pdf, "-upw u1"))
        ' Page 9 of the two-page template is its last page, under the new page's text.
        Dim Page1 = Poppler("pdftotext", Pdf, "-upw u1 -f 1 -l 1")
        Assert.Contains("Second page", Page1)
        Assert.Contains("Library calls", Page1)
        r = Fetch("Call=PDF&Template=missing-" & Name)
        Assert.Equal(Net.HttpStatusCode.InternalServerError, r.StatusCode)
        ' The handler reports a failure as status 500 with a body of "ERR: " and the exception's
        ' type name.
        Assert.StartsWith("ERR: FileNotFoundException", r.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub LayoutTextBreaksAtSpacesAndHandsBackWhatDidNotFit()
        ' One short word gives one line, and Y on the second reply line is that line's height:
        ' Substring(2) drops "Y=".
        Dim H As Double = Val(Body("Call=Layout&Text=one").Split(vbLf)(1).Substring(2))
        Const Words As String = "Call=Layout&Width=60&Text=one%20two%20three%20four%20five%20six%20seven"
        ' At width 60 the seven words fall two to a line (one two / three four / five six /
        ' seven), so Y = 4H and nothing is left over.
        Assert.Equal("Result=True" & vbLf & "Y=" & 4 * H & vbLf & "Text=", Body(Words))
        ' Offset adds 5 for each line: 4(H + 5).
        Assert.Equal("Result=True" & vbLf & "Y=" & 4 * (H + 5) & vbLf & "Text=", Body(Words & "&Offset=5"))
        ' Measure and centring leave the line breaks and height unchanged.
        Assert.Equal("Result=True" & vbLf & "Y=" & 4 * H & vbLf & "Text=", Body(Words & "&Measure=1&Align=Center"))
        ' MaxY = 2.5H admits two lines, so Y = 2H and the words that did not fit come back with
        ' Result=False.
        Assert.Equal("Result=False" & vbLf & "Y=" & 2 * H & vbLf & "Text=five six seven", Body(Words & "&MaxY=" & 2.5 * H))
        ' DoNotBreak lays out nothing unless all of it fits: Y stays 0 and the whole text is
        ' handed back.
        Assert.Equal("Result=False" & vbLf & "Y=0" & vbLf & "Text=one two three four five six seven", Body(Words & "&MaxY=" & 2.5 * H & "&DoNotBreak=1"))
        ' Starting at Y = 50 with MaxY = 50 leaves no room, so Y is unchanged and "abc" is
        ' returned.
        Assert.Equal("Result=False" & vbLf & "Y=50" & vbLf & "Text=abc", Body("Call=Layout&Text=abc&Y=50&MaxY=50"))
        ' Markup takes no room when processed; the rest starts after it.
        Const Bold As String = "Call=Layout&Width=60&Text=%3Cb%3Eone%20two%3C%2Fb%3E%20three%20four&MaxY="
        Assert.Equal("Result=False" & vbLf & "Y=" & H & vbLf & "Text=three four", Body(Bold & 1.5 * H & "&Markup=1"))
        ' Without Markup the tags count as text: only "<b>one" fits the first line, and the rest
        ' keeps its closing tag.
        Assert.Equal("Result=False" & vbLf & "Y=" & H & vbLf & "Text=two</b> three four", Body(Bold & 1.5 * H))
        ' LF and CRLF each break a line, giving a, b and c on three lines, so Y = 3H.
        Assert.Equal("Result=True" & vbLf & "Y=" & 3 * H & vbLf & "Text=", Body("Call=Layout&Align=Right&Text=a%0Ab%0D%0Ac"))
    End Sub

    <Fact>
    Public Sub DrawImageSizesWithTheLaterLimitWinningAndReportsAMissingFile()
        Dim Name = Guid.NewGuid().ToString("N") & ".png"
        ' A 200 × 100 image, in 2:1 proportion.
        Using b As New Drawing.Bitmap(200, 100)
            b.Save(IO.Path.Combine(Dir, Name), Drawing.Imaging.ImageFormat.Png)
        End Using
        Assert.Matches("^Result=True\nWidth=100\nHeight=50\n", Body("Call=Image&MaxWidth=100&File=" & Name))
        ' MinHeight 80 is applied after MaxWidth 100 and wins: height 80 forces width 160,
        ' breaking the width limit.
        Assert.Matches("^Result=True\nWidth=160\nHeight=80\n", Body("Call=Image&MaxWidth=100&MinHeight=80&File=" & Name))
        ' With KeepAspect=0 the height is anything but the 50 that keeping the proportion would
        ' give.
        Assert.Matches("^Result=True\nWidth=100\nHeight=(?!50\n)", Body("Call=Image&MaxWidth=100&KeepAspect=0&File=" & Name))
        Assert.Matches("^Result=False\nWidth=0\nHeight=0\nErr=Err in DrawImage 53: ", Body("Call=Image&File=missing-" & Name))
        IO.File.Delete(IO.Path.Combine(Dir, Name))
    End Sub

    ''' <summary>
    ''' Hands the decoded image back through Img so callers can check its size and format. ?. yields
    ''' Nothing when no bar code is found, and every format is tried.
    ''' </summary>
    Private Function Decode(Query As String, ByRef Img As Drawing.Bitmap) As String
        Img = New Drawing.Bitmap(Fetch("Call=Barcode&" & Query).Content.ReadAsStreamAsync().Result)
        Dim Res = New ZXing.BarcodeReader With {.Options = New ZXing.Common.DecodingOptions With {.TryHarder = True}}.Decode(Img)
        Return Res?.Text
    End Function

    <Fact>
    Public Sub ABarcodeDecodesBackToItsDataAtItsSize()
        Dim Img As Drawing.Bitmap = Nothing
        Assert.Equal("Syve-Vex 9", Decode("Height=40&Scale=2&Symbology=Code128&Data=" & Uri.EscapeDataString("Syve-Vex 9"), Img))
        ' Height 40 at Scale 2 gives an image 80 high.
        Assert.Equal(80, Img.Height)
        ' Height under 10 becomes 60 and Scale under 1 becomes 1; Scale 2 doubles both sides, as a JPEG too.
        Assert.Equal("ABC", Decode("Symbology=Code128&Data=ABC&Height=5&Scale=0", Img))
        ' The width at Scale 1, used below to check that Scale 2 doubles it.
        Dim W = Img.Width
        Assert.Equal(60, Img.Height)
        Assert.Equal("ABC", Decode("Symbology=Code128&Data=ABC&Scale=2&Format=jpg", Img))
        Assert.Equal(Drawing.Imaging.ImageFormat.Jpeg, Img.RawFormat)
        ' At Scale 2 the default height of 60 becomes 120 and the width doubles.
        Assert.Equal({2 * W, 120}, {Img.Width, Img.Height})
        ' The base64 reply decodes to the same bytes as the plain image reply.
        Assert.Equal(Fetch("Call=Barcode&Symbology=CodeQr&Data=ABC").Content.ReadAsByteArrayAsync().Result, Convert.FromBase64String(Body("Call=Barcode&Symbology=CodeQr&Data=ABC&Format=base64")))
        Assert.Equal("ERR: ArgumentException: Barcode symbology not supported: Unknown", Body("Call=Barcode&Symbology=Unknown&Data=1"))
        ' EAN-13 takes digits only, so "ABC" is refused.
        Assert.StartsWith("ERR: ArgumentException", Body("Call=Barcode&Symbology=CodeEan13&Data=ABC"))
    End Sub

    ''' <summary>
    ''' Uses the given signed-in session, so the login's cookies go with the call.
    ''' </summary>
    Private Function Ask(s As WebClientSession, Query As String) As String
        s.Get("Examples/LibraryCalls.ashx?" & Query)
        Return s.LastBody
    End Function

    ' A tblMainTableCols row of Module: DBColName;DBColType;UIColName;UIColWidth;UIEditControl;Data;Data2;Data3;Data4;OtherData1;ReadOnly;Disabled
    Private Function Col(Module_ As String, Spec As String) As Integer
        Dim v = Spec.Split(";"c), a As New List(Of Object) From {"@m", Module_}
        For i As Integer = 0 To 11 : a.Add("@p" & i) : a.Add(v(i)) : Next
        Return CInt(App.Scalar("INSERT INTO tblMainTableCols (Module, DBColName, DBColType, UIColName, UIColWidth, UIEditControl, UIEditControlData, UIEditControlData2, UIEditControlData3, UIEditControlData4, OtherData1, ReadOnly, Disabled)" &
                               " VALUES (@m, @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11); SELECT SCOPE_IDENTITY()", a.ToArray()))
    End Function

    ' Access to an object (ObjType = its table) for the members of a group the administrator is not in.
    Private Sub Restrict(Table As String, Key As Integer)
        App.Scalar("IF NOT EXISTS (SELECT 1 FROM tblSecGroups WHERE GroupName=N'L9 none') INSERT INTO tblSecGroups (GroupName) VALUES (N'L9 none')")
        App.Scalar("INSERT INTO tblSecObjectAccess (ObjType, ObjKey, GroupID) SELECT @t, @k, GroupID FROM tblSecGroups WHERE GroupName=N'L9 none'", "@t", Table, "@k", Key)
    End Sub

    <Fact>
    Public Sub ASpreadShowsTheModulesColumnsAsTheirCellTypesWithTheRowKeys()
        ' The keys go in as b then a; the list box must show them in key order because its query
        ' sorts them.
        App.Scalar("INSERT INTO tblMainLookup (LookupCat, LookupKey, Description) VALUES (N'L9', N'b', N''); INSERT INTO tblMainLookup (LookupCat, LookupKey, Description) VALUES (N'L9', N'a', N'')")
        ' k holds the new column IDs, which reappear as CSS classes and in the script names. The
        ' columns cover the cell types: read-only int, text with a "wide" class, currency with
        ' s=EUR and dd=2, a fixed list, a SQL list box, a check box, a date, a popup button, a
        ' width-0 column and a disabled one.
        Dim k = {Col("L9.Item", "t.ItemID AS ID;int;ID;40;int;;;;;;1;0"), Col("L9.Item", "Name;;Name;120;;;;;wide;;0;0"), Col("L9.Item", "Price;;Price;80;cur;;s=EUR|dd=2;;;;0;0"),
                 Col("L9.Item", "Kind;;Kind;80;ddl;x|y|z;;1;;;0;0"), Col("L9.Item", "Cat;;Cat;80;lbx;;SELECT LookupKey FROM tblMainLookup WHERE LookupCat=N'L9' ORDER BY LookupKey;;;;0;0"),
                 Col("L9.Item", "Active;;Active;30;cbx;;;;;;0;0"), Col("L9.Item", "Due;;Due;100;dt;;;;;;0;0"), Col("L9.Item", "Pick;;Pick;60;rbtn;Pick.aspx?ID=;h=400|w=600|p=1|qc=1;;;Sel;0;0"),
                 Col("L9.Item", "Hidden;;Hidden;0;;;;;;;0;0"), Col("L9.Item", "Gone;;Gone;50;;;;;;;0;1")}
        ' Fields names nine columns and leaves out the disabled Gone.
        Dim s = App.SignedIn(), Q = "Call=Spread&Prefix=L9.&RecType=Item&Fields=ID|Name|Price|Kind|Cat|Active|Due|Pick|Hidden"
        ' Row 2 has a non-numeric key "x" and blank or unmatched values, to show the defaults.
        Dim H = Ask(s, Q & "&Row=7|Pen|1234.5|y|b|True|2024-02-29 10:05|P7|h&Row=x|Ink||q|||no||")
        Assert.Contains("<th style=""width:40px;"">ID</th><th style=""width:120px;"">Name</th><th style=""width:80px;"">Price</th><th style=""width:80px;"">Kind</th><th style=""width:80px;"">Cat</th><th style=""width:30px;"">Active</th><th style=""width:100px;"">Due</th><th style=""width:60px;"">Pick</th>" & vbLf, H)
        Assert.Contains("<td><span class=""" & k(0) & " RO"">7</span></td>", H)
        ' "x" shows as 0 in the int cell, while Keys below still keeps 'x'.
        Assert.Contains("<td><span class=""" & k(0) & " RO"">0</span></td>", H)
        Assert.Matches("value=""Pen"" name=""\w+"" class=""" & k(1) & " E wide""", H)
        Assert.Contains("<span class=""" & k(2) & " E"">EUR1,234.50</span>", H)
        ' A blank price shows as EUR0.00: the currency prefix and two decimals still apply.
        Assert.Contains("<span class=""" & k(2) & " E"">EUR0.00</span>", H)
        Assert.Contains("<option selected=""selected"" value=""y"">y</option>", H)
        Assert.Matches("<select size=""4"" class=""" & k(4) & " E"">\s*<option value=""a"">a</option>\s*<option selected=""selected"" value=""b"">b</option>", H)
        ' Only row 1's True is checked; "no" and blank leave the box clear.
        Assert.Single(Regex.Matches(H, "checked=""checked""").Cast(Of Match))
        Assert.Contains("value=""29 Feb 2024 10:05:00""", H)
        ' The popup's script name is built from the column ID, "_E_" and OtherData1 (Sel).
        Dim J = "jsbct" & k(7) & "_E_Sel"
        Assert.Contains("<input type=""submit"" name=""b0_7"" value=""P7"" onclick=""" & J & "(this.id);return false;""", H)
        Assert.Contains("function " & J & "(id) {var ids = id.replace(/fps\_/gi,'');", H)
        ' h=400 and w=600 from Data2 set the popup window size, and the link takes the row's value
        ' from grid column 1.
        Assert.Contains("window.open('Pick.aspx?ID=' + fps.GetValue(row,1),'" & J & "_popup','width=600,height=400", H)
        ' A width-0 column gets no header cell.
        Assert.DoesNotContain(">Hidden<", H)
        ' ColNames includes Hidden even though it has no header, and Keys come from the first
        ' column of each row.
        Assert.Contains("<pre>ColNames='ID', 'Name', 'Price', 'Kind', 'Cat', 'Active', 'Due', 'Pick', 'Hidden'" & vbLf & "Keys='7', 'x'" & vbLf & "Err=</pre>", Net.WebUtility.HtmlDecode(H))
        ' Without rows there are no columns either.
        H = Ask(s, Q)
        Assert.DoesNotContain("<th", H)
        Assert.Contains("<pre>ColNames=" & vbLf & "Keys=" & vbLf, H)
        ' Text the lists already hold stays in front of them.
        H = Net.WebUtility.HtmlDecode(Ask(s, Q & "&Row=9&ColNames='Old'&Keys='0'"))
        Assert.Contains("<pre>ColNames='Old', 'ID', 'Name', 'Price', 'Kind', 'Cat', 'Active', 'Due', 'Pick', 'Hidden'" & vbLf & "Keys='0', '9'" & vbLf, H)
    End Sub

    <Fact>
    Public Sub ColumnSetUpFollowsTheLoginsAccessAndStaysCachedUntilInvalidated()
        ' Code is read-only, Qty has an alias, Secret is given to another group below, and Old is
        ' disabled.
        Dim Code = Col("L9.Cfg", "Code;nvarchar(20);Code;50;;;;;;;1;0"), Qty = Col("L9.Cfg", "t.Qty AS Qty;int;Qty;50;int;;;;;;0;0"), Secret = Col("L9.Cfg", "Secret;money;Secret;50;;;;;;;0;0")
        Col("L9.Cfg", "Old;int;Old;50;;;;;;;0;1")
        Restrict("tblMainTableCols", Secret)
        ' G is the grid column used as GridKey.
        Dim G = CInt(App.Scalar("INSERT INTO tblMainSlickGridCols (Module, DBColName, DBColType, UIColName, ReadOnly) VALUES (N'L9.Cfg', N'Code', N'nvarchar(20)', N'Code', 1); SELECT SCOPE_IDENTITY()"))
        App.Scalar("INSERT INTO tblMainSlickGridCols (Module, DBColName, DBColType, UIColName, ReadOnly) VALUES (N'L9.Cfg', N'Qty', N'int', N'Qty', 0)")
        Dim s = App.SignedIn(), Q = "Call=Columns&Prefix=L9&RecType=Cfg&GridKey=" & G
        ' Cols=2 because Secret is withheld and Old is disabled. Permission 1 on read-only Code is
        ' granted. Type reports Secret's type even though Secret is hidden, and GridType stays
        ' empty because no grid column is named Secret.
        Assert.Equal("Cols=2" & vbLf & "Names=Code,t.Qty AS Qty" & vbLf & "Access=True" & vbLf & "Type=money" & vbLf & "Grid=Code,Qty" & vbLf & "GridAccess=True" & vbLf & "GridType=" & vbLf & "Err=",
                     Ask(s, Q & "&ColKey=" & Code & "&Permission=1&Field=Secret"))
        ' Update needs a column that is not read-only; the disabled column is named only with All; Secret is another group's.
        Assert.Equal("Cols=2" & vbLf & "Names=Code,t.Qty AS Qty,Old" & vbLf & "Access=False" & vbLf & "Type=" & vbLf & "Grid=Code,Qty" & vbLf & "GridAccess=False" & vbLf & "GridType=int" & vbLf & "Err=",
                     Ask(s, Q & "&ColKey=" & Code & "&Permission=2&Field=Qty&All=1"))
        ' Secret's own key is refused because its access belongs to the other group.
        Assert.Contains("Access=False", Ask(s, Q & "&ColKey=" & Secret & "&Permission=1"))
        Assert.Contains("Access=True", Ask(s, Q & "&ColKey=" & Qty & "&Permission=2"))
        ' Added after the first call, so the replies below show whether they come from cache.
        Col("L9.Cfg", "Added;int;Added;50;;;;;;;0;0")
        App.Scalar("INSERT INTO tblMainSlickGridCols (Module, DBColName, UIColName) VALUES (N'L9.Cfg', N'More', N'More')")
        Assert.StartsWith("Cols=2" & vbLf & "Names=Code,t.Qty AS Qty" & vbLf, Ask(s, Q))
        Assert.Contains("Grid=Code,Qty" & vbLf, s.LastBody)
        ' Only Invalidate=1 makes the new table column and grid column appear.
        Assert.StartsWith("Cols=3" & vbLf & "Names=Code,t.Qty AS Qty,Added" & vbLf, Ask(s, Q & "&Invalidate=1"))
        Assert.Contains("Grid=Code,Qty,More" & vbLf, s.LastBody)
        ' An unknown RecType gives both messages, joined with no separator.
        Assert.EndsWith("Err=You do not have sufficient permission to view any table columns.You do not have sufficient permission to view any slickgrid table columns.", Ask(s, "Call=Columns&Prefix=L9&RecType=None"))
    End Sub

    <Fact>
    Public Sub TabsAreTheLoginsEnabledOnesAndStayCachedUntilInvalidated()
        ' Inserts a tab whose URL carries the {{TabParam}} placeholder and returns its ID.
        Dim Tab = Function(Title As String, Disabled As Integer) CInt(App.Scalar("INSERT INTO tblMainTabs (ModuleKey, TabTitle, TabURL, Disabled) VALUES (N'L9.Main', @t, @u, @d); SELECT SCOPE_IDENTITY()", "@t", Title, "@u", Title & ".aspx?p={{TabParam}}", "@d", Disabled))
        Dim Home = Tab("Home", 0), Old = Tab("Old", 1), Secret = Tab("Secret", 0)
        Restrict("tblMainTabs", Secret)
        Dim s = App.SignedIn()
        ' Old (disabled) and Secret (the other group's) are left out. Each line is
        ' ID|title|URL|flag, and the placeholder comes out empty even with TabParam=7.
        Assert.Equal("Tabs=1" & vbLf & Home & "|Home|Home.aspx?p=|False" & vbLf & "Access=True" & vbLf & "Err=", Ask(s, "Call=Tabs&Prefix=L9&TabType=Main&TabKey=" & Home & "&TabParam=7"))
        ' Disabled=1 lists all three, flagging Old and Secret True. A trailing dot on Prefix
        ' reaches the same tabs.
        Assert.Equal("Tabs=3" & vbLf & Home & "|Home|Home.aspx?p=|False" & vbLf & Old & "|Old|Old.aspx?p=|True" & vbLf & Secret & "|Secret|Secret.aspx?p=|True" & vbLf & "Access=False" & vbLf & "Err=",
                     Ask(s, "Call=Tabs&Prefix=L9.&TabType=Main&Disabled=1&TabKey=" & Secret))
        ' A disabled tab is refused as the current tab.
        Assert.Contains("Access=False", Ask(s, "Call=Tabs&Prefix=L9&TabType=Main&TabKey=" & Old))
        Dim More = Tab("More", 0)
        ' More is missing from the cached list, yet access to it is still granted.
        Assert.StartsWith("Tabs=1" & vbLf, Ask(s, "Call=Tabs&Prefix=L9&TabType=Main&TabKey=" & More))
        Assert.EndsWith("Access=True" & vbLf & "Err=", s.LastBody)
        ' Invalidate=1 reloads the list with More, in insertion order.
        Assert.StartsWith("Tabs=2" & vbLf & Home & "|Home|Home.aspx?p=|False" & vbLf & More & "|More|", Ask(s, "Call=Tabs&Prefix=L9&TabType=Main&Invalidate=1"))
        Assert.Equal("Tabs=0" & vbLf & "Access=False" & vbLf & "Err=You do not have sufficient permission to view any tabs.", Ask(s, "Call=Tabs&Prefix=L9&TabType=None&TabKey=" & Home))
    End Sub

    <Fact>
    Public Sub AnExternalFileRequestBecomesAPdfOfItsUrlThroughTheCrystalService()
        ' The service fetches the URL within the requesting session.
        App.Scalar("INSERT INTO tblMainReports (ReportID, ReportName, Description, Target, ReportSrc, ReportType, DispOrder) VALUES (N'CX9', N'CX9', N'', N'', N'LoginList.rpt', N'Crystal', 0)")
        ' The report reads FromID and AsOf, each passed with its _DT type suffix.
        Dim s = App.SignedIn(), Url = App.BaseUrl & "Reports/ReportCrystal.aspx?RID=CX9&FromID=1&AsOf=2024-02-29&AsOf_DT=dt&OutputFormat=html"
        Dim r = s.Get("Examples/LibraryCalls.ashx?Call=ExtFile&Popup=0&URL=" & Uri.EscapeDataString(Url))
        ' With Popup=0 the handler redirects (302) to the fetch URL, whose last segment repeats
        ' the job ID.
        Assert.Equal(Net.HttpStatusCode.Found, r.StatusCode)
        Dim Loc = r.Headers.Location.ToString(), m = Regex.Match(Loc, "^" & Regex.Escape(App.BaseUrl) & "Print/FetchExtCrystalRpt/(\d+)/\1$")
        Assert.True(m.Success, Loc)
        ' The queued job keeps the requested URL as given.
        Assert.Equal(Url, App.Scalar("SELECT ReportURL FROM tblCRJobQueue WHERE CRJobID=@j", "@j", CInt(m.Groups(1).Value)))
        ' Polls up to 60 × 0.5 s while the fetch page still answers "Please wait".
        For i As Integer = 1 To 60
            r = s.Get(Loc)
            If Not s.LastBody.StartsWith("Please wait") Then Exit For
            Threading.Thread.Sleep(500)
        Next
        Assert.Equal("application/pdf", r.Content.Headers.ContentType.MediaType)
        Assert.Contains("@MyLoginID: 1", Poppler("pdftotext", r.Content.ReadAsByteArrayAsync().Result))
        ' Without Popup=0 the reply is a script that opens a window named after the job, with
        ' Filename in place of the second job ID.
        Assert.Matches("^<SCRIPT>var Job(\d+)=window.open\('" & Regex.Escape(App.BaseUrl) & "Print/FetchExtCrystalRpt/\1/words\.pdf','Job\1','width=400,height=300,", Ask(s, "Call=ExtFile&Filename=words.pdf&URL=" & Uri.EscapeDataString(Url)))
        ' With a JobID, no job is queued; HTML=1 returns the fetch URL followed by an empty Err
        ' line.
        Assert.Equal(App.BaseUrl & "Print/FetchExtCrystalRpt/12/12" & vbLf & "Err=", Ask(s, "Call=ExtFile&JobID=12&HTML=1&Popup=0"))
        ' An empty URL with no JobID gives both messages, joined.
        Assert.Equal("Err=Please specify URL to get external file from!Invalid JobID specified.", Ask(s, "Call=ExtFile&URL="))
        Assert.Equal(vbLf & "Err=Invalid JobID specified.", Ask(s, "Call=ExtFile&JobID=0&HTML=1"))
    End Sub

    <Fact>
    Public Sub CrystalRequestUrlsCarryTheControlsParametersAndTheLastReportsFirst()
        Dim s = App.SignedIn(), Rpt = "/SyveVex/Reports/ReportCrystal.aspx?RID="
        ' The space in the RID and in the file name comes out as "+". ReqRID keeps the requested
        ' IDs, each wrapped in pipes.
        Assert.Equal(Rpt & "R+1&OutputFormat=pdf&OutputFilename=My+Out.pdf" & vbLf & "ReqRID=|R 1|", Ask(s, "Call=Crystal&RID=R%201&Format=pdf&File=My%20Out.pdf"))
        ' Controls without cr_param or a value add nothing; a check box always has one.
        Assert.Equal(Rpt & "R2&From=2024-01-31&From_DT=dt&Paid=False&Qty=5&Qty_DT=int&Amt=1.5&Amt_DT=dbl" & vbLf & "ReqRID=|R2||R 1|",
                     Ask(s, "Call=Crystal&RID=R2&Format=CRViewer&Ctl=txt|From|dt|2024-01-31&Ctl=chk|Paid||&Ctl=ddl|Qty|int|5&Ctl=txt||dbl|9&Ctl=txt|Empty|str|&Ctl=txt|Amt|dbl|1.5"))
        ' Asking for R 1 again moves it to the front without a duplicate.
        Assert.Equal(Rpt & "R+1&OutputFormat=xls_r" & vbLf & "ReqRID=|R 1||R2|", Ask(s, "Call=Crystal&RID=R%201&Format=xls_r"))
        ' An empty RID gives an empty URL and leaves the list as it was.
        Assert.Equal(vbLf & "ReqRID=|R 1||R2|", Ask(s, "Call=Crystal&RID="))
        ' A 120-character ID cuts the list to 100 characters: the leading "|" plus 99 x's.
        Assert.EndsWith("ReqRID=|" & New String("x"c, 99), Ask(s, "Call=Crystal&RID=" & New String("x"c, 120)))
        ' Name and value are form-encoded. A datetime type becomes dt, no type adds no _DT part,
        ' and an empty value adds nothing.
        Assert.Equal("A+B=x%26y&A+B_DT=int", Ask(s, "Call=URLParam&Name=A%20B&Value=x%26y&Type=int"))
        Assert.Equal("D=2024-01-31&D_DT=dt", Ask(s, "Call=URLParam&Name=D&Value=2024-01-31&Type=datetime"))
        Assert.Equal("S=v", Ask(s, "Call=URLParam&Name=S&Value=v"))
        Assert.Equal("", Ask(s, "Call=URLParam&Name=D&Value=&Type=dbl"))
        ' An int @@LoginID is the signed-in login's ID: the report lists the logins from it on.
        App.Scalar("INSERT INTO tblMainReports (ReportID, ReportName, Description, Target, ReportSrc, ReportType, DispOrder) VALUES (N'CR9', N'CR9', N'', N'', N'LoginList.rpt', N'Crystal', 0)")
        Dim ID = CInt(App.Scalar("INSERT INTO tblSecLogins (LoginName, DispName) VALUES (N'cr9', N'C9'); SELECT SCOPE_IDENTITY()"))
        Dim c = App.SignedIn("cr9")
        c.Get(Split(Ask(c, "Call=Crystal&RID=CR9&Format=csv&Ctl=txt|FromID|int|@@LoginID&Ctl=txt|AsOf|dt|2024-01-31"), vbLf)(0))
        ' The CSV starts at cr9's own ID and marks that row with * under Me.
        Assert.Equal("LoginID,LoginName,DispName,Me" & vbCrLf & ID & ",cr9,C9,*" & vbCrLf, c.LastBody)
    End Sub

    <Fact>
    Public Sub AStoredValueFeedsGenReportUntilTheNextStoreReplacesIt()
        ' The report's source is just the p1 and p9 tokens, so the reply shows the stored parts
        ' directly.
        App.Scalar("INSERT INTO tblMainReports (ReportID, ReportName, Description, Target, ReportSrc, ReportType, DispOrder) VALUES (N'G9L', N'G9L', N'', N'', N'{{global.p1}}+{{global.p9}}', N'', 0)")
        Dim s = App.SignedIn()
        ' The nine pipe-separated parts become p1..p9: here p1 = 3 and p9 = x.
        Assert.Equal("1", Ask(s, "Call=Store&Key=1-l9&Days=3&Value=" & Uri.EscapeDataString("3||||||||x")))
        Assert.Equal("3+x", s.Get("Reports/GenReport.aspx?RID=G9L&PKey=1-l9").Content.ReadAsStringAsync().Result)
        Assert.Equal("1", Ask(s, "Call=Store&Key=1-l9&Value=" & Uri.EscapeDataString("4||||||||y")))
        Assert.Equal("4+y", s.Get("Reports/GenReport.aspx?RID=G9L&PKey=1-l9").Content.ReadAsStringAsync().Result)
        ' After the second store there is still one row for the key, and its expiry is more than
        ' two days away.
        Assert.Equal(1, CInt(App.Scalar("SELECT COUNT(*) FROM tblMainTempStore WHERE KeyValue=N'1-l9' AND ExpiryDate > GETDATE()+2")))
    End Sub

    <Fact>
    Public Sub TransmorgifyFillsTheParametersAndOnlyItsNineFormTakesTheLastSix()
        ' P1 holds "a<b" to show HTML encoding, and P3 a newline to show the <br>.
        Const T As String = "&Text={{global.p1}}/{{global.p3}}/{{global.p4}}/{{global.p9}}&P1=a%3Cb&P3=x%0Ay&P4=d&P9=i"
        ' Without Nine, p4 and p9 are not filled in and come out as &nbsp;.
        Assert.Equal("a&lt;b/x<br>y/&nbsp;/&nbsp;" & vbLf & "Err=", Body("Call=Transmorgify" & T))
        Assert.Equal("a&lt;b/x<br>y/d/i" & vbLf & "Err=", Body("Call=Transmorgify&Nine=1" & T))
        ' The Init query runs with p1 as a number, and {{L.LoginName}} takes its result: login 1
        ' is admin.
        Assert.Equal("admin" & vbLf & "Err=", Body("Call=Transmorgify&P1=1&Text=" & Uri.EscapeDataString("<!--<Init><Query|L>SELECT LoginName FROM tblSecLogins WHERE LoginID={{global.p1|sql|num}}</Query></Init>-->{{L.LoginName}}")))
        Assert.Equal(vbLf & "Err=Nothing to transmorgify.", Body("Call=Transmorgify&Text="))
        Assert.Equal(vbLf & "Err=Nothing to transmorgify.", Body("Call=Transmorgify&Nine=1"))
    End Sub

    <Fact>
    Public Sub ReportAndPageTemplateListsFollowTheLoginsTargetsAndRefuseAnUnsafeFilter()
        For Each r In {({"L9a", "Bravo", ""}), ({"L9b", "Alpha", "|nobody|"}), ({"L9c", "Charlie", "|admin|"})}
            App.Scalar("INSERT INTO tblMainReports (ReportID, ReportName, Description, Target, ReportSrc, ReportType, DispOrder) VALUES (@i, @i, @d, @t, N'', N'', 0)", "@i", r(0), "@d", r(1), "@t", r(2))
        Next
        App.Scalar("INSERT INTO tblMainReportGroupings (ReportGroup, ReportID) VALUES (N'G9', N'L9a'); INSERT INTO tblMainReportGroupings (ReportGroup, ReportID) VALUES (N'G9', N'L9b')")
        App.Scalar("INSERT INTO tblMainReportPageTmpl (PageTemplateID, Description) VALUES (N'T92', N'Zulu'); INSERT INTO tblMainReportPageTmpl (PageTemplateID, Description) VALUES (N'T91', N'Yankee')")
        App.Scalar("INSERT INTO tblMainReportPageTmpls (ReportID, PageTemplateID) VALUES (N'L9a', N'T92')")
        ' Mine keeps only this test's L9 and T9 lines plus the True/False flag, joined with
        ' commas, since other tests' reports also appear.
        Dim s = App.SignedIn(), Mine = Function(q As String) String.Join(",", Ask(s, q).Split(ChrW(10)).Where(Function(l) l.StartsWith("L9") OrElse l.StartsWith("T9") OrElse l.StartsWith("True") OrElse l.StartsWith("False")))
        ' L9b, targeted at |nobody|, shows only with All=1. The lists are sorted by description:
        ' Alpha, Bravo, Charlie.
        Assert.Equal("True,L9a|Bravo,L9c|Charlie", Mine("Call=Reports"))
        Assert.Equal("True,L9b|Alpha,L9a|Bravo,L9c|Charlie", Mine("Call=Reports&All=1"))
        ' Group G9 holds L9a and L9b, and without All only L9a shows.
        Assert.Equal("True" & vbLf & "L9a|Bravo" & vbLf, Ask(s, "Call=Reports&List=Group&Group=G9"))
        Assert.Equal("True" & vbLf & "L9b|Alpha" & vbLf & "L9a|Bravo" & vbLf, Ask(s, "Call=Reports&List=Group&Group=G9&All=1"))
        Assert.Equal("True" & vbLf & "T92|Zulu" & vbLf, Ask(s, "Call=Reports&List=Pages&RID=L9a"))
        ' A report with no page templates answers False.
        Assert.Equal("False" & vbLf, Ask(s, "Call=Reports&List=Pages&RID=L9b"))
        Assert.Equal("True,T91|Yankee,T92|Zulu", Mine("Call=Reports&List=Templates"))
        Assert.Equal("True" & vbLf & "T92|Zulu" & vbLf, Ask(s, "Call=Reports&List=Templates&Filter=" & Uri.EscapeDataString("Description LIKE N'Zu%'")))
        ' A second statement, a subquery and a trailing comment each make the reply False.
        For Each f In {"1=1; DELETE FROM tblMainReports", "PageTemplateID IN (SELECT ReportID FROM tblMainReports)", "1=1 --"}
            Assert.Equal("False" & vbLf, Ask(s, "Call=Reports&List=Templates&Filter=" & Uri.EscapeDataString(f)))
        Next
    End Sub

    <Fact>
    Public Sub NumberToTextJsStringsAndTryFormatGiveTheirText()
        Assert.Equal("ONE THOUSAND TWO HUNDRED THIRTY FOUR  AND CENTS FIFTY SIX ", Body("Call=NumberToText&Number=1234.56"))
        ' The minus sign is dropped, and the spacing of the words is part of the expected text.
        Assert.Equal("TWO MILLION  FIVE HUNDRED   AND CENTS SEVEN ", Body("Call=NumberToText&Number=-2000500.07"))
        Assert.Equal("ONE MILLION    ", Body("Call=NumberToText&Number=1000000"))
        Assert.Equal("TWO MILLION  FIVE   ", Body("Call=NumberToText&Number=2000005"))
        Assert.Equal(" ZERO AND CENTS NINETEEN ", Body("Call=NumberToText&Number=0.19"))
        Assert.Equal("""a\""b\'c\\\n\t\u20AC""", Body("Call=Js&Text=" & Uri.EscapeDataString("a""b'c\" & vbLf & vbTab & "€")))
        Assert.StartsWith("ERR: NullReferenceException", Body("Call=Js"))
        ' The n: and d: prefixes make the value a number or a date before formatting.
        Assert.Equal("1,234.50", Body("Call=Format&Value=n:1234.5&Format=" & Uri.EscapeDataString("#,##0.00")))
        Assert.Equal("29 Feb 2024", Body("Call=Format&Value=d:2024-02-29&Format=d%20MMM%20yyyy"))
        ' A format of "%" yields empty text, as does a null value below.
        Assert.Equal("", Body("Call=Format&Value=d:2024-02-29&Format=%25"))
        Assert.Equal("", Body("Call=Format&Value=null&Format=0"))
    End Sub

    <Fact>
    Public Sub TokensFillATemplateOrTextAndExtractChunkFindsTheNestedPair()
        ' {{Words}} has no Content after it, so it stays as is. Pre and Post wrap the filled
        ' template.
        Assert.Equal("<div><p>Dear Ann,</p>" & vbLf & "<p>We received 12.50 ({{Words}}).</p>" & vbLf & "</div>" & vbLf & "Err=",
                     Body("Call=Tokens&File=Example.htm&Token={{Name}}&Content=Ann&Token={{Amount}}&Content=12.50&Token={{Words}}&Pre=%3Cdiv%3E&Post=%3C%2Fdiv%3E"))
        Assert.Matches("^\nErr=SyveVex modMain.GetFileTextAndProcessTokens\(\) Err: Cannot find template file/file is empty, path> .*_NoWebAccess\\Templates\\Missing\.htm$", Body("Call=Tokens&File=Missing.htm"))
        ' A token without Content is left in the text.
        Assert.Equal("Hi Ann {{M}}" & vbLf & "Err=", Body("Call=Tokens&Text=Hi%20{{N}}%20{{M}}&Token={{N}}&Content=Ann&Token={{M}}"))
        Assert.Equal("Hi {{N}}" & vbLf & "Err=", Body("Call=Tokens&Text=Hi%20{{N}}"))
        Const Br As String = "Call=Chunk&Front=%5B&Back=%5D&Text=a[b[c]d]e[f]g"
        ' Reading from the end: the last ']' is at 12 and pairs with the '[' at 10. The reply
        ' gives 10, the text before it, the inside "f" and the rest "g".
        Assert.Equal("10" & vbLf & "a[b[c]d]e" & vbLf & "f" & vbLf & "g", Body(Br))
        ' With Start=8, the ']' at 8 pairs with the '[' at 2, skipping the nested [c], so 2 and
        ' b[c]d come back.
        Assert.Equal("2" & vbLf & "a" & vbLf & "b[c]d" & vbLf & "e[f]g", Body(Br & "&Start=8"))
        ' With Start=6, the ']' at 6 pairs with the '[' at 4, giving the inner "c".
        Assert.Equal("4" & vbLf & "a[b" & vbLf & "c" & vbLf & "d]e[f]g", Body(Br & "&Start=6"))
        Assert.Equal("2" & vbLf & "x" & vbLf & "a{{b}}c" & vbLf & "y", Body("Call=Chunk&Front={{&Back=}}&Text=x{{a{{b}}c}}y"))
        ' The last ']' has no opener (the '[' at 2 pairs with the ']' at 4), so the reply is 0
        ' with empty parts.
        Assert.Equal("0" & vbLf & vbLf & vbLf, Body("Call=Chunk&Front=%5B&Back=%5D&Text=a[b]c]"))
    End Sub
End Class
