' Stand-in helper (shared with stubs/Services): lines of text as a small PDF through PDFsharp 1.50. PDFsharp reads font
' files through Windows' GDI, so a font resolver hands it DejaVu Sans from the system's fonts instead.
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts

Friend Module PdfText
    Private Class DejaVu
        Implements IFontResolver
        Public Function ResolveTypeface(ByVal familyName As String, ByVal isBold As Boolean, ByVal isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Return New FontResolverInfo("DejaVuSans")
        End Function
        Public Function GetFont(ByVal faceName As String) As Byte() Implements IFontResolver.GetFont
            Return IO.File.ReadAllBytes("/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf")
        End Function
    End Class

    Function Make(ByVal Lines As IEnumerable(Of String), Optional ByVal Landscape As Boolean = False) As Byte()
        SyncLock GetType(DejaVu)
            If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New DejaVu
        End SyncLock
        Dim Doc As New PdfSharp.Pdf.PdfDocument, F As New XFont("DejaVu Sans", 9), G As XGraphics = Nothing, Y As Double = 1000, H As Double = 0
        For Each L As String In Lines
            For i As Integer = 1 To Math.Max(Len(L), 1) Step 110
                If Y > H - 40 Then
                    If G IsNot Nothing Then G.Dispose()
                    Dim P = Doc.AddPage()
                    P.Orientation = If(Landscape, PdfSharp.PageOrientation.Landscape, PdfSharp.PageOrientation.Portrait)
                    G = XGraphics.FromPdfPage(P) : Y = 40 : H = P.Height.Point
                End If
                G.DrawString(Mid(L, i, 110), F, XBrushes.Black, 40, Y, XStringFormats.TopLeft) : Y += 12
            Next
        Next
        If G IsNot Nothing Then G.Dispose()
        If Doc.PageCount = 0 Then Doc.AddPage()
        Using ms As New IO.MemoryStream
            Doc.Save(ms, False)
            Return ms.ToArray()
        End Using
    End Function
End Module
