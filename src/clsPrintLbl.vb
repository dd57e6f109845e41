' Lists installed printers and prints one label page of four text lines and a Code 39 barcode,
' each given as a "text•size•x•y" string. PrintLabel attaches either the plain or the rotated
' PrintPage handler, prints and detaches it. The handler passes each spec to a parser that splits
' it, builds the font and hands the position to a drawing routine. Each drawing step logs its own
' errors through ModuleLog, so a bad spec drops only that item. ScaleImg is a separate helper that
' stretches an image to a fixed size.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing

Public Class clsPrintLbl
    ''' <summary>
    ''' Because of On Error Resume Next, a failure while enumerating returns whatever names were
    ''' collected before it.
    ''' </summary>
    Public Shared Function GetInstalledPrinters() As List(Of String)
        On Error Resume Next

        Dim PrinterList As New List(Of String)
        Dim PrinterName As String

        For Each PrinterName In PrinterSettings.InstalledPrinters
            PrinterList.Add(PrinterName)
        Next

        Return PrinterList
    End Function

    Public Shared Function GetInstalledPrintersStr(ByVal Delimiter As String) As String
        On Error Resume Next

        Dim PrinterList As String = ""
        Dim PrinterName As String

        For Each PrinterName In PrinterSettings.InstalledPrinters
            PrinterList = PrinterList & Delimiter & PrinterName
        Next

        ' Each name is prefixed with the delimiter and the first one is cut off: ";" with printers
        ' A and B gives ";A;B", returned as "A;B"; with no printers the result is empty.
        Return Mid(PrinterList, Len(Delimiter) + 1)
    End Function

    ''' <summary>
    ''' Each spec holds text, font size in points, X and Y separated by "•"; the defaults only show
    ''' that layout, and since CSng("FontSize") fails, an item left at its default or left empty is
    ''' logged and skipped.
    ''' </summary>
    Public PrintToPrinterName As String = "" 'as installed in the device
    Public LabelLine1 As String = "Line1•FontSize•X•Y"
    Public LabelLine2 As String = "Line2•FontSize•X•Y"
    Public LabelLine3 As String = "Line3•FontSize•X•Y"
    Public LabelLine4 As String = "Line4•FontSize•X•Y"
    Public Barcode39 As String = "Barcode•FontSize•X•Y"
    Public Rotate90Deg As Boolean = False

    Public Sub PrintLabel()
        Dim LabelDoc As New PrintDocument

        ' Rotate90Deg picks which single handler is attached while Print runs; the Using block
        ' disposes the document afterwards.
        Using LabelDoc
            LabelDoc.PrinterSettings.PrinterName = PrintToPrinterName
            If Rotate90Deg = True Then
                AddHandler LabelDoc.PrintPage, AddressOf PrintPageHandlerRotate90deg
                LabelDoc.Print()
                RemoveHandler LabelDoc.PrintPage, AddressOf PrintPageHandlerRotate90deg
            Else
                AddHandler LabelDoc.PrintPage, AddressOf PrintPageHandler
                LabelDoc.Print()
                RemoveHandler LabelDoc.PrintPage, AddressOf PrintPageHandler
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Draws a labelled grid every 20 units, 0 to 2500 across and 0 to 500 down, for reading off X
    ''' and Y values when laying out a label.
    ''' </summary>
    Private Sub PrintGrid(ByVal e As PrintPageEventArgs)
        On Error GoTo L0

        Dim f As New Font("Arial", 6, FontStyle.Regular)
        Dim i As Integer

        For i = 0 To 500 Step 20
            e.Graphics.DrawLine(Pens.Black, 0, i, 2500, i)
            e.Graphics.DrawString(i, f, Brushes.Black, 0, i)
        Next
        For i = 0 To 2500 Step 20
            e.Graphics.DrawLine(Pens.Black, i, 0, i, 500)
            If i > 0 Then e.Graphics.DrawString(i, f, Brushes.Black, i, 0)
        Next
        Exit Sub

L0:
        ModuleLog("clsPrintLbl.PrintGrid Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify, False, False)
    End Sub

    Private Sub PrintBarcode2Rotate90deg(ByVal Text As String, ByVal e As PrintPageEventArgs)
        On Error GoTo L0

        Dim Out() As String = Split(Text, "•")
        Dim BC39Txt As String = Out(0)
        ' Code 39 uses an asterisk as start and stop character, so one is added at each end when
        ' missing: "12345" becomes "*12345*", while "*12345*" stays as is.
        If BC39Txt.StartsWith("*") = False Then BC39Txt = "*" & BC39Txt
        If BC39Txt.EndsWith("*") = False Then BC39Txt = BC39Txt & "*"
        Using F As New Font("3 of 9 Barcode", CSng(Out(1)), FontStyle.Regular)
            PrintTextRotate90deg(BC39Txt, F, CSng(Out(2)), CSng(Out(3)), e)
        End Using
        Exit Sub
L0:
        ModuleLog("clsPrintLbl.PrintBarcode2 Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify, False, False)
    End Sub

    Private Sub PrintText2Rotate90deg(ByVal Text As String, ByVal e As PrintPageEventArgs)
        On Error GoTo L0

        Dim Out() As String = Split(Text, "•")
        Using F As New Font("Arial", CSng(Out(1)), FontStyle.Regular)
            PrintTextRotate90deg(Out(0), F, CSng(Out(2)), CSng(Out(3)), e)
        End Using
        Exit Sub
L0:
        ModuleLog("clsPrintLbl.PrintText2 Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify, False, False)
    End Sub

    Private Sub PrintTextRotate90deg(ByVal Text As String, ByVal F As Font, ByVal PosX As Single, ByVal PosY As Single, ByVal e As PrintPageEventArgs)
        On Error GoTo L0

        Dim sFormat As New StringFormat
        sFormat.Alignment = StringAlignment.Near
        Dim sSize As SizeF = e.Graphics.MeasureString(Text, F)
        Dim printableArea As SizeF
        printableArea = e.Graphics.VisibleClipBounds.Size
        If printableArea.IsEmpty Then printableArea = e.PageBounds.Size ' Mono's printer Graphics has no clip
        ' Moving the origin to the right edge and turning 90° clockwise maps a point (x, y) to
        ' page (width − y, x), so text runs top to bottom: PosX 10, PosY 20 starts 10 down and 20
        ' in from the right. The layout rectangle swaps width and height to match the turned axes.
        e.Graphics.TranslateTransform(printableArea.Width, 0)
        e.Graphics.RotateTransform(90)
        e.Graphics.DrawString(Text, F, Brushes.Black, New RectangleF(PosX, PosY, printableArea.Height, printableArea.Width), sFormat)
        ' Each call applies its own translate and rotate, so without this reset the next item
        ' would be turned again on top of this one.
        e.Graphics.ResetTransform()
        Exit Sub
L0:
        ModuleLog("clsPrintLbl.PrintTextRotate90deg Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify, False, False)
    End Sub

    Private Sub PrintBarcode2(ByVal Text As String, ByVal e As PrintPageEventArgs)
        On Error GoTo L0

        Dim Out() As String = Split(Text, "•")
        Dim BC39Txt As String = Out(0)
        If BC39Txt.StartsWith("*") = False Then BC39Txt = "*" & BC39Txt
        If BC39Txt.EndsWith("*") = False Then BC39Txt = BC39Txt & "*"
        Using F As New Font("3 of 9 Barcode", CSng(Out(1)), FontStyle.Regular)
            PrintText(BC39Txt, F, CSng(Out(2)), CSng(Out(3)), e)
        End Using
        Exit Sub
L0:
        ModuleLog("clsPrintLbl.PrintBarcode2 Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify, False, False)
    End Sub

    Private Sub PrintText2(ByVal Text As String, ByVal e As PrintPageEventArgs)
        On Error GoTo L0

        Dim Out() As String = Split(Text, "•")
        Using F As New Font("Arial", CSng(Out(1)), FontStyle.Regular)
            PrintText(Out(0), F, CSng(Out(2)), CSng(Out(3)), e)
        End Using
        Exit Sub
L0:
        ModuleLog("clsPrintLbl.PrintText2 Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify, False, False)
    End Sub

    Private Sub PrintText(ByVal Text As String, ByVal F As Font, ByVal PosX As Single, ByVal PosY As Single, ByVal e As PrintPageEventArgs)
        On Error GoTo L0

        Dim sFormat As New StringFormat
        sFormat.Alignment = StringAlignment.Near
        Dim sSize As SizeF = e.Graphics.MeasureString(Text, F)
        Dim printableArea As SizeF
        printableArea = e.Graphics.VisibleClipBounds.Size
        ' The layout rectangle starts at the given position but takes the full visible size, so
        ' long text wraps only past the page edge, where it is clipped.
        e.Graphics.DrawString(Text, F, Brushes.Black, New RectangleF(PosX, PosY, printableArea.Width, printableArea.Height), sFormat)

        Exit Sub
L0:
        ModuleLog("clsPrintLbl.PrintText Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify, False, False)
    End Sub

    Private Sub PrintPageHandler(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        On Error GoTo L0

        Dim iPosX As Integer = 5 'Margin from left
        Dim iPosY As Integer = 15 'Margin from top

        'Print each line of text on the label
        PrintText2(LabelLine1, e)
        PrintText2(LabelLine2, e)
        PrintText2(LabelLine3, e)
        PrintText2(LabelLine4, e)

        PrintBarcode2(Barcode39, e)

        ' Each helper above logs its own errors, so one faulty spec does not stop the other lines
        ' or the barcode; this handler always produces a single page.
        e.HasMorePages = False
        Exit Sub
L0:
        ModuleLog("clsPrintLbl.PrintPageHandler Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify, False, False)
    End Sub

    Private Sub PrintPageHandlerRotate90deg(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        On Error GoTo L0

        'Print each line of text on the label
        PrintText2Rotate90deg(LabelLine1, e)
        PrintText2Rotate90deg(LabelLine2, e)
        PrintText2Rotate90deg(LabelLine3, e)
        PrintText2Rotate90deg(LabelLine4, e)

        PrintBarcode2Rotate90deg(Barcode39, e)

        e.HasMorePages = False
        Exit Sub
L0:
        ModuleLog("clsPrintLbl.PrintPageHandlerRotate90deg Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify, False, False)
    End Sub

    ''' <summary>
    ''' Stretches the whole source to exactly destWidth by destHeight without keeping the aspect
    ''' ratio: a 100×50 image scaled to 200×200 turns each source pixel into a 2×4 block. The caller
    ''' owns and must dispose the returned bitmap; the source is not disposed.
    ''' </summary>
    Public Function ScaleImg(ByVal Img As Drawing.Image, ByVal destWidth As Integer, ByVal destHeight As Integer) As Drawing.Image
        Dim sourceWidth As Integer = Img.Width
        Dim sourceHeight As Integer = Img.Height
        Dim sourceX As Integer = 0
        Dim sourceY As Integer = 0
        Dim destX As Integer = 0
        Dim destY As Integer = 0

        Dim bmPhoto As New Drawing.Bitmap(destWidth, destHeight, PixelFormat.Format32bppRgb)
        Dim grPhoto As Drawing.Graphics = Drawing.Graphics.FromImage(bmPhoto)
        ' The 32-bit RGB target has no alpha channel, so it is cleared to white first;
        ' nearest-neighbour sampling with smoothing off keeps pixel edges hard instead of blending
        ' them.
        grPhoto.Clear(Drawing.Color.White)
        grPhoto.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
        grPhoto.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
        grPhoto.SmoothingMode = Drawing2D.SmoothingMode.None

        grPhoto.DrawImage(Img, New Rectangle(destX, destY, destWidth, destHeight), New Rectangle(sourceX, sourceY, sourceWidth, sourceHeight), Drawing.GraphicsUnit.Pixel)
        grPhoto.Dispose()

        Return bmPhoto
    End Function

End Class
