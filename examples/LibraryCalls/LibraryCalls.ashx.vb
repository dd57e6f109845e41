''' <summary>
''' Plays the calling module's part for the project's public calls that no page reaches: LibraryCalls.ashx?Call=Name runs
''' one Case, with the query's parameters, and shows the result (a PDF, an image, or the values the call gave back as text).
''' Files named by a parameter live in the temp folder's SyveVex/.
''' </summary>
Public Class LibraryCalls
    Implements IHttpHandler, SessionState.IRequiresSessionState

    Public Sub ProcessRequest(Context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim Q As NameValueCollection = Context.Request.Unvalidated.QueryString, R As HttpResponse = Context.Response
        R.ContentType = "text/plain"
        Try
            Select Case Q("Call")
                Case "PDF" ' a two-page document through clsPDFSharpHelper; Template/Page: page one from that PDF
                    Dim P As New clsPDFSharpHelper, X As Double = 60, Y As Double = 70
                    If Q("Template") <> "" Then P.PDF_NewPage_FromTemplate(TempFile(Q("Template")), Val(Q("Page"))) Else P.PDF_NewPage()
                    P.SetFont("Arial", "Arial Unicode MS", 18, clsPDFSharpHelper.PDFFontStyle.Bold, clsPDFSharpHelper.PDFFontEmbed.Always_Embed)
                    P.LayoutText_AlignCenter("Library calls", 0, Y, 595, 800, 0, 0, 128, False)
                    P.SetFont("Arial", "Arial Unicode MS", 11, clsPDFSharpHelper.PDFFontStyle.Regular, clsPDFSharpHelper.PDFFontEmbed.Always_Embed)
                    P.LayoutText(If(Q("Text"), "Prices: 12.50 € and ¥ 1000, laid out in a box with the Unicode fallback font."), X, Y, 300, 400, 0, 0, 0, False, 2, True)
                    P.LayoutText_AlignRight("Aligned right", X, Y, 475, 800, 0, 0, 0, False)
                    P.LayoutText_ProcessMarkup("Markup: <b>bold words</b> then plain", X, Y, 475, 800, 0, 0, 0, False, , , , True)
                    P.DrawSmallCapsText("Small caps line", (X), Y, 475, 90, 0, 0)
                    P.DrawRectangle(X, Y + 10, 100, 40, 255, 0, 0, 2)
                    P.DrawRectangle(X + 120, Y + 10, 100, 40, 200, 220, 255)
                    P.DrawRectangle(X + 240, Y + 10, 100, 40, 0, 128, 0, 1, 220, 255, 220)
                    P.DrawLine(X, Y + 70, X + 475, Y + 70, 0, 0, 0, 0.5)
                    Dim Img As String = TempFile(Guid.NewGuid().ToString("N") & ".png")
                    IO.File.WriteAllBytes(Img, modBarcode.GetImage2PNG_Byte(modBarcode.GetBarcode("SYVEVEX-42", modBarcode.BarcodeSymbology.Code128)))
                    P.DrawImage(Img, X, Y + 90, True, , 200)
                    IO.File.Delete(Img)
                    P.PDF_NewPage(False, "Letter")
                    P.LayoutText("Second page", X, 100, 400, 800, 0, 0, 0, False)
                    P.AddPageNumbers(X, 560, "Page {CurPageNo} of {TotalPages}")
                    P.AddPageNumbers_SmallCapsText(400, 30, "Sheet {CurPageNo}/{TotalPages}")
                    If Q("UserPassword") & Q("OwnerPassword") <> "" Then P.PDF_Settings(Q("UserPassword"), Q("OwnerPassword"), Q("NoCopy") = "", Q("NoModify") = "", Q("NoPrint") = "")
                    If Q("Save") <> "" Then P.SavePDF(TempFile(Q("Save")))
                    P.SendPDF("Library calls.pdf", Q("Download") <> "")
                Case "Layout" ' LayoutText and its forms on a blank page: what they return and leave in Y and Text
                    Dim P As New clsPDFSharpHelper, Text As String = Q("Text"), Y As Double = Val(Q("Y")), Ok As Boolean
                    Dim W As Double = Val(If(Q("Width"), "200")), MaxY As Double = Val(If(Q("MaxY"), "800")), NoBreak As Boolean = Q("DoNotBreak") <> "", Measure As Boolean = Q("Measure") <> ""
                    Select Case Q("Align")
                        Case "Right" : Ok = P.LayoutText_AlignRight(Text, 50, Y, W, MaxY, 0, 0, 0, NoBreak, Val(Q("Offset")), , Measure, Q("Markup") <> "")
                        Case "Center" : Ok = P.LayoutText_AlignCenter(Text, 50, Y, W, MaxY, 0, 0, 0, NoBreak, Val(Q("Offset")), , Measure, Q("Markup") <> "")
                        Case Else : Ok = P.LayoutText_ProcessMarkup(Text, 50, Y, W, MaxY, 0, 0, 0, NoBreak, Val(Q("Offset")), , Measure, Q("Markup") <> "")
                    End Select
                    R.Write("Result=" & Ok & vbLf & "Y=" & Y.ToString(Globalization.CultureInfo.InvariantCulture) & vbLf & "Text=" & Text)
                Case "Image" ' DrawImage's sizing of an image file (nothing drawn)
                    Dim P As New clsPDFSharpHelper, W As Double, H As Double, Err As String = ""
                    Dim Ok As Boolean = P.DrawImage(TempFile(Q("File")), 0, 0, Q("KeepAspect") <> "0", Val(Q("MinWidth")), Val(Q("MaxWidth")), Val(Q("MinHeight")), Val(Q("MaxHeight")), W, H, True, Err)
                    R.Write("Result=" & Ok & vbLf & "Width=" & W & vbLf & "Height=" & H & vbLf & "Err=" & Err)
                Case "Barcode" ' modBarcode.GetBarcode as PNG (Format=jpg: JPEG, Format=base64: the PNG as Base64 text)
                    Dim Img As Drawing.Image = modBarcode.GetBarcode(Q("Data"), [Enum].Parse(GetType(modBarcode.BarcodeSymbology), Q("Symbology"), True), Val(Q("Height")), Val(Q("Scale")))
                    Select Case Q("Format")
                        Case "jpg" : R.ContentType = "image/jpeg" : R.BinaryWrite(modBarcode.GetImage2JPG_Byte(Img))
                        Case "base64" : R.Write(modBarcode.GetImage2PNG_Base64(Img))
                        Case Else : R.ContentType = "image/png" : R.BinaryWrite(modBarcode.GetImage2PNG_Byte(Img))
                    End Select
                Case "Spread" ' modMainTblCol.PopulateSpread on a page: columns from GetModuleTableCols(Prefix, RecType), rows Row=v1|v2|… of the fields Fields=f1|f2|…; ColNames, Keys: what they hold before the call
                    Dim Cols As DataTable = Nothing, Items As New DataTable, Err As String = "", ColNames As String = Q("ColNames"), Keys As String = Q("Keys")
                    modMainTblCol.GetModuleTableCols(Cols, Q("Prefix"), Q("RecType"), Err)
                    For Each Fld As String In Split(Q("Fields"), "|") : Items.Columns.Add(Fld) : Next
                    For Each Row As String In If(Q.GetValues("Row"), {}) : Items.Rows.Add(Split(Row, "|")) : Next
                    Dim Pg As New Page, F As New HtmlControls.HtmlForm, S As New FarPoint.Web.Spread.FpSpread With {.ID = "fps"}
                    Pg.Controls.Add(F) : F.Controls.Add(S)
                    modMainTblCol.PopulateSpread(S, Cols, Items, Q("Sheet"), ColNames, Keys)
                    F.Controls.Add(New LiteralControl("<pre>ColNames=" & HttpUtility.HtmlEncode(ColNames & vbLf & "Keys=" & Keys & vbLf & "Err=" & Err) & "</pre>"))
                    R.ContentType = "text/html"
                    CType(Pg, IHttpHandler).ProcessRequest(Context)
                Case "Columns" ' a module's column set-up (Prefix, RecType; ColKey, GridKey, Permission, Field): modMainTblCol, and modMainTblCols for its grid; Invalidate=1 drops the cached ones first
                    Dim P As String = Q("Prefix"), T As String = Q("RecType"), K As String = Replace(P & ".", "..", ".") & T, Err As String = "", DT As DataTable = Nothing, DS As DataSet = Nothing, Grid As String = ""
                    Dim Col As Integer = Val(Q("ColKey")), Perm As Integer = Val(Q("Permission"))
                    If Q("Invalidate") <> "" Then modMainTblCols.GetModuleTableColsAndNames_InvalidateCache(K) : modMainTblCols.GetModuleSlickGridColsAndNames_InvalidateCache(K)
                    Dim n As Integer = modMainTblCol.GetModuleTableCols(DT, P, T, Err)
                    modMainTblCols.GetModuleSlickGridColsAndNames(K, DS, Grid, Err)
                    R.Write("Cols=" & n & vbLf & "Names=" & modMainTblCol.GetModuleTableDBColNames(P, T, Q("All") <> "") & vbLf & "Access=" & modMainTblCol.CheckModuleTableColAccessControl(P, T, Col, Perm) &
                            vbLf & "Type=" & modMainTblCol.GetModuleFieldUpdateDBType(P, T, Q("Field")) & vbLf & "Grid=" & Grid & vbLf & "GridAccess=" & modMainTblCols.CheckModuleSlickGridColAccess(K, Val(Q("GridKey")), Perm) &
                            vbLf & "GridType=" & modMainTblCols.GetModuleSlickGridFieldDBType(K, Q("Field")) & vbLf & "Err=" & Err)
                Case "Tabs" ' modTabs: the login's tabs of Prefix/TabType (Disabled=1: all, flagged), CheckTabAccessControl of TabKey (with TabParam when given); Invalidate=1 drops the cached ones first
                    Dim DT As DataTable = Nothing, Err As String = "", P As String = Q("Prefix"), T As String = Q("TabType"), Key As Integer = Val(Q("TabKey"))
                    If Q("Invalidate") <> "" Then modTabs.GetTabs_InvalidateCache(P, T)
                    Dim n As Integer = If(Q("Disabled") <> "", modTabs.GetTabs(DT, P, T, True, Err), modTabs.GetTabs(DT, P, T, Err))
                    R.Write("Tabs=" & n & vbLf & Rows(DT) & "Access=" & If(Q("TabParam") Is Nothing, modTabs.CheckTabAccessControl(P, T, Key), modTabs.CheckTabAccessControl(P, T, Key, Q("TabParam"))) & vbLf & "Err=" & Err)
                Case "ExtFile" ' PrintMain.RequestExtFile queues URL for the Crystal service, then FetchExtAppJob shows the job's script (Popup) or redirects to its fetch URL; JobID=n: that job; HTML=1: FetchExtAppJobHTML
                    Dim Err As String = "", Job As Integer = If(Q("JobID") <> "", Val(Q("JobID")), PrintMain.RequestExtFile(Q("URL"), Q("OutputFile"), Err)), Pop As Boolean = Q("Popup") <> "0"
                    If Q("HTML") <> "" Then
                        R.Write(PrintMain.FetchExtAppJobHTML(Job, Pop, 400, 300, Err, Q("Filename")) & vbLf & "Err=" & Err)
                    ElseIf Not PrintMain.FetchExtAppJob(Job, Pop, 400, 300, Err, Q("Filename")) Then
                        R.Write("Err=" & Err)
                    End If
                Case "Crystal" ' PrintMain.CrytalReport_Request for RID (Format, File), with Ctl=kind|cr_param|cr_paramdt|value controls (kind txt, chk, ddl) inside a panel inside a panel
                    Dim Outer As New Panel, Inner As New Panel, Err As String = "", Fmt As PrintMain.CrystalOutputFormat = [Enum].Parse(GetType(PrintMain.CrystalOutputFormat), If(Q("Format"), "CRViewer"), True)
                    Outer.Controls.Add(Inner)
                    For Each c As String In If(Q.GetValues("Ctl"), {})
                        Dim p() As String = Split(c, "|"), W As WebControl
                        Select Case p(0)
                            Case "chk" : W = New CheckBox With {.Checked = p(3) <> ""}
                            Case "ddl" : W = New DropDownList : CType(W, DropDownList).Items.Add(p(3))
                            Case Else : W = New TextBox With {.Text = p(3)}
                        End Select
                        If p(1) <> "" Then W.Attributes("cr_param") = p(1)
                        W.Attributes("cr_paramdt") = p(2)
                        Inner.Controls.Add(W)
                    Next
                    R.Write(If(Q("Ctl") Is Nothing, PrintMain.CrytalReport_Request(Q("RID"), Fmt, Q("File"), Err), PrintMain.CrytalReport_Request(Q("RID"), Outer.Controls, Fmt, Q("File"), Err)) & vbLf & "ReqRID=" & Context.Session("ReqRID"))
                Case "URLParam" ' PrintMain.CrytalReport_GetURLParam (Type str, int, dbl, datetime)
                    R.Write(PrintMain.CrytalReport_GetURLParam(Q("Name"), Q("Value"), [Enum].Parse(GetType(PrintMain.CrystalURLParamDataType), If(Q("Type"), "str"))))
                Case "Store" ' PrintMain.InsertDataValue: Value kept under Key (Days) for Reports/GenReport.aspx?RID=…&PKey=Key
                    R.Write(PrintMain.InsertDataValue(Q("Key"), Q("Value"), IGWebAppSecure.Main.GetCurrentLoginID(), Val(If(Q("Days"), "1"))))
                Case "Transmorgify" ' PrintMain.TransmorgifyText over Text with P1-P3, or TransmorgifyText2 with P1-P9 (Nine=1), on the application's database
                    Dim Err As String = "", p(8) As String, Cnn As String = Configuration.ConfigurationManager.ConnectionStrings("AppConnectionString").ConnectionString
                    For i As Integer = 0 To 8 : p(i) = If(Q("P" & (i + 1)), "") : Next
                    R.Write(If(Q("Nine") <> "", PrintMain.TransmorgifyText2(Q("Text"), Cnn, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), , , , Err),
                               PrintMain.TransmorgifyText(Q("Text"), Cnn, p(0), p(1), p(2), , , , Err)) & vbLf & "Err=" & Err)
                Case "Reports" ' PrintMain's lists: List=Group (Group), Pages (RID's page templates), Templates (Filter), else the reports; All=1: without the login's target filter
                    Dim DT As DataTable = Nothing, Ok As Boolean
                    Select Case Q("List")
                        Case "Group" : Ok = PrintMain.GetGroupReports(Q("Group"), DT, Q("All") = "")
                        Case "Pages" : Ok = PrintMain.GetReportPageTemplates(Q("RID"), DT)
                        Case "Templates" : Ok = PrintMain.GetPageTemplates(DT, Q("Filter"))
                        Case Else : Ok = PrintMain.GetReportList(DT, Q("All") = "")
                    End Select
                    R.Write(Ok & vbLf & Rows(DT))
                Case "NumberToText"
                    R.Write(modMain.NumberToText(Decimal.Parse(Q("Number"), Globalization.CultureInfo.InvariantCulture)))
                Case "Tokens" ' each Token=… replaced by its Content=…: in the template File (_NoWebAccess/Templates; Pre, Post) by GetFileTextAndProcessTokens, else in Text by Content_ProcessTokens
                    Dim Err As String = "", Text As String = Q("Text"), Tk() As String = Q.GetValues("Token"), Ct() As String = Q.GetValues("Content"), Pre As String = Q("Pre"), Post As String = Q("Post")
                    If Q("File") Is Nothing Then modMain.Content_ProcessTokens(Text, Tk, Ct) Else Text = modMain.GetFileTextAndProcessTokens(Q("File"), Tk, Ct, Pre, Post, Err)
                    R.Write(Text & vbLf & "Err=" & Err)
                Case "Chunk" ' modMain.ExtractChunk: where Text splits at the Front…Back pair whose Back is the last one (before Start), and the three parts
                    Dim Text As String = Q("Text"), Top As String = "", Chunk As String = "", Bottom As String = ""
                    Dim Pos As Integer = modMain.ExtractChunk(Text, Q("Front"), Q("Back"), Top, Chunk, Bottom, Val(If(Q("Start"), "-1")))
                    R.Write(Pos & vbLf & Top & vbLf & Chunk & vbLf & Bottom)
                Case "Js"
                    R.Write(modPageHelper.EncodeJsString(Q("Text")))
                Case "Format" ' modPageHelper.TryFormat of Value (n:number, d:date, null, else text) with Format
                    Dim V As String = Q("Value"), O As Object = V
                    If V = "null" Then O = DBNull.Value Else If V Like "n:*" Then O = Double.Parse(Mid(V, 3), Globalization.CultureInfo.InvariantCulture) Else If V Like "d:*" Then O = Date.Parse(Mid(V, 3), Globalization.CultureInfo.InvariantCulture)
                    R.Write(modPageHelper.TryFormat(O, Q("Format")))
                Case Else
                    R.Write("Call=PDF|Layout|Image|Barcode|Spread|Columns|Tabs|ExtFile|Crystal|URLParam|Store|Transmorgify|Reports|NumberToText|Tokens|Chunk|Js|Format")
            End Select
        Catch ex As Exception When Not TypeOf ex Is Threading.ThreadAbortException
            R.Clear()
            R.ContentType = "text/plain"
            R.StatusCode = 500
            R.Write("ERR: " & ex.GetType().Name & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>A table's rows, one a line, the columns joined by "|".</summary>
    Private Shared Function Rows(DT As DataTable) As String
        Rows = ""
        If DT IsNot Nothing Then
            For Each r As DataRow In DT.Rows : Rows &= String.Join("|", r.ItemArray) & vbLf : Next
        End If
    End Function

    Private Shared Function TempFile(Name As String) As String
        Return IO.Path.Combine(IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "SyveVex")).FullName, IO.Path.GetFileName(Name))
    End Function

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class
