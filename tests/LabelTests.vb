Imports System.Text.RegularExpressions

''' <summary>Label printing (JSON.ashx GetPrinterList and PrintLabel, clsPrintLbl) to the CUPS queue SyveVexLabel that
''' start.sh sets up; cups-pdf writes each job as a PDF to /tmp/SyveVex/Labels, read back with poppler and ZXing.</summary>
<Collection("App")>
Public Class LabelTests
    Private ReadOnly App As AppFixture
    ''' <summary>
    ''' Jobs looks only at the top level of this folder, for *.pdf files.
    ''' </summary>
    Private Const Labels As String = "/tmp/SyveVex/Labels"

    Public Sub New(App As AppFixture)
        Me.App = App
    End Sub

    ''' <summary>
    ''' Starts the tool without a shell and reads all of stdout before WaitForExit, so a full output
    ''' pipe cannot stall it. Stderr is not redirected. The result is returned by assigning to the
    ''' function name.
    ''' </summary>
    Private Shared Function Run(Tool As String, Args As String) As String
        Dim psi As New ProcessStartInfo(Tool, Args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8}
        Using p As Process = Process.Start(psi)
            Run = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using
    End Function

    ''' <summary>Prints a label whose four lines and bar code carry Tag; returns the JSON reply.</summary>
    Private Function Print(Printer As String, Tag As String, Rotate As Boolean, Qty As Integer, X As Integer, Y As Integer) As String
        ' Rotate90Deg=1 is added only when Rotate is set.
        Dim q = "BCMain/JSON.ashx?Action=PrintLabel&PrinterName=" & Printer & "&Qty=" & Qty & If(Rotate, "&Rotate90Deg=1", "")
        For i = 1 To 4
            ' Each line is "text•size•x•y". Line i sits at Y + 20(i − 1): with Y = 20 the lines
            ' fall at 20, 40, 60 and 80, which the L1 and L4 box checks depend on.
            q &= "&Line" & i & "=" & Uri.EscapeDataString("L" & i & Tag & "•10•" & X & "•" & (Y + 20 * i - 20))
        Next
        Dim s = App.SignedIn()
        ' The bar code carries Tag at size 24, 100 below Y. Tag is uppercase hex, which Code 39
        ' can encode.
        s.Get(q & "&Barcode=" & Uri.EscapeDataString(Tag & "•24•" & X & "•" & (Y + 100)))
        Return s.LastBody
    End Function

    ''' <summary>Once the queue has no job left (60 s at most), the job files since Since whose text holds Tag.</summary>
    Private Shared Function Jobs(Tag As String, Since As Date) As List(Of String)
        ' lpstat -o prints nothing once the queue is empty. After 120 × 0.5 s the files are
        ' scanned anyway.
        For i = 1 To 120
            If Run("lpstat", "-o SyveVexLabel") = "" Then Exit For
            Threading.Thread.Sleep(500)
        Next
        ' A file counts only if it was written at or after Since and its text holds Tag, so other
        ' tests' jobs in the same folder are ignored.
        Return IO.Directory.GetFiles(Labels, "*.pdf").Where(Function(f) IO.File.GetLastWriteTime(f) >= Since AndAlso Run("pdftotext", f & " -").Contains(Tag)).ToList()
    End Function

    ''' <summary>A word's box in pdftotext -bbox output: xMin, yMin, xMax, yMax.</summary>
    Private Shared Function Box(Pdf As String, Word As String) As Double()
        ' The -bbox output gives each word's box in points, with y measured from the page top.
        ' Word is inserted into the pattern as is, which works for the letter-and-digit words
        ' passed here.
        Dim m = Regex.Match(Run("pdftotext", "-bbox " & Pdf & " -"), "xMin=""([\d.]+)"" yMin=""([\d.]+)"" xMax=""([\d.]+)"" yMax=""([\d.]+)"">" & Word & "<")
        Assert.True(m.Success, Word & " not in " & Pdf)
        Return {Val(m.Groups(1).Value), Val(m.Groups(2).Value), Val(m.Groups(3).Value), Val(m.Groups(4).Value)}
    End Function

    Private Shared Function Barcode(Pdf As String) As String
        ' GetTempFileName creates an empty file. pdftoppm -singlefile appends .png to the root it
        ' is given, so the image is Png & ".png", and both files are deleted afterwards.
        Dim Png = IO.Path.GetTempFileName()
        Run("pdftoppm", "-r 150 -png -singlefile " & Pdf & " " & Png)
        Using Img As New Drawing.Bitmap(Png & ".png")
            ' Rendered at 150 dpi. AutoRotate lets the rotated label decode, and only Code 39 is
            ' tried.
            Dim r = New ZXing.BarcodeReader With {.AutoRotate = True, .Options = New ZXing.Common.DecodingOptions With {.TryHarder = True, .PossibleFormats = {ZXing.BarcodeFormat.CODE_39}}}.Decode(Img)
            Barcode = If(r Is Nothing, "", r.Text)
        End Using
        IO.File.Delete(Png) : IO.File.Delete(Png & ".png")
    End Function

    Private Shared Function NewTag() As String
        ' Eight uppercase hex characters are enough to tell this test's job files apart from
        ' others in the folder.
        Return Guid.NewGuid().ToString("N").Substring(0, 8).ToUpper()
    End Function

    <Fact>
    Public Sub ThePrinterListNamesTheLabelQueue()
        Dim s = App.SignedIn()
        s.Get("BCMain/JSON.ashx?Action=GetPrinterList")
        Assert.Contains("""RetVal"":0", s.LastBody)
        ' RetMsg holds the printer names separated by •; the queue must be one of the split items.
        Assert.Contains("SyveVexLabel", Split(Regex.Match(s.LastBody, """RetMsg"":""([^""]*)""").Groups(1).Value, "•"))
    End Sub

    <Fact>
    Public Sub ALabelPrintsItsLinesAndACode39BarcodeUprightOrRotated()
        ' Since is set one second back so a job file stamped in the same second still passes the
        ' write-time filter.
        Dim Since = Now.AddSeconds(-1), Tag = NewTag(), RTag = NewTag()
        Assert.Contains("""RetVal"":0", Print("SyveVexLabel", Tag, False, 1, 50, 20))
        ' Rotated, X runs down the page and Y is the distance in from its right edge.
        Assert.Contains("""RetVal"":0", Print("SyveVexLabel", RTag, True, 1, 60, 20))
        ' Single also checks that each tag produced exactly one job file.
        Dim Pdf = Jobs(Tag, Since).Single(), RPdf = Jobs(RTag, Since).Single()
        Dim Txt = Run("pdftotext", Pdf & " -")
        For i = 1 To 4
            Assert.Contains("L" & i & Tag, Txt)
        Next
        ' pdftotext ends each page with a form feed, so one form feed means a one-page job.
        Assert.Equal(1, Txt.Count(Function(c) c = vbFormFeed))
        Dim b = Box(Pdf, "L1" & Tag)
        Assert.InRange(b(0), 49, 52) : Assert.InRange(b(1), 19, 22)
        ' A box wider than it is tall means the text runs upright.
        Assert.True(b(2) - b(0) > b(3) - b(1))
        b = Box(Pdf, "L4" & Tag)
        Assert.InRange(b(1), 79, 82)
        Assert.Equal(Tag, Barcode(Pdf))
        b = Box(RPdf, "L1" & RTag)
        Assert.True(b(3) - b(1) > b(2) - b(0))
        Dim Width = Val(Regex.Match(Run("pdftotext", "-bbox " & RPdf & " -"), "<page width=""([\d.]+)""").Groups(1).Value)
        ' Rotated with X = 60 and Y = 20: the first line starts about 60 down the page, and its
        ' right edge lies about 20 in from the page width.
        Assert.InRange(b(1), 59, 62) : Assert.InRange(b(2), Width - 21, Width - 19)
        Assert.Equal(RTag, Barcode(RPdf))
    End Sub

    <Fact>
    Public Sub AQuantityAboveTenPrintsTenLabels()
        Dim Since = Now.AddSeconds(-1), Tag = NewTag()
        Assert.Contains("""RetVal"":0", Print("SyveVexLabel", Tag, False, 12, 50, 20))
        Dim Found = Jobs(Tag, Since)
        ' Twelve were asked for. Ten job files come back, one page each, so quantity is capped at
        ' ten.
        Assert.Equal(10, Found.Count)
        Assert.Equal(10, Found.Sum(Function(f) Run("pdftotext", f & " -").Count(Function(c) c = vbFormFeed)))
    End Sub

    <Fact>
    Public Sub AnUnknownPrinterFailsThroughPrintLabelsErrorHandler()
        ' The count before the call shows that PrintLabel's error handler writes exactly one log
        ' row, alongside RetVal 10010.
        Dim Before = CInt(App.Scalar("SELECT COUNT(*) FROM tblMainLogs WHERE Details LIKE N'JSON.ashx PrintLabel Err%'"))
        Assert.Contains("""RetVal"":10010", Print("NoSuchPrinter", NewTag(), False, 1, 50, 20))
        Assert.Equal(Before + 1, CInt(App.Scalar("SELECT COUNT(*) FROM tblMainLogs WHERE Details LIKE N'JSON.ashx PrintLabel Err%'")))
    End Sub
End Class
