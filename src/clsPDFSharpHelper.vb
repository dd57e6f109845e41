' Builds a PDF in memory with PdfSharp through one stateful object that tracks the current page,
' its XGraphics context and the fonts in use. Pages come from PDF_NewPage or from a page copied
' out of a template file, and each page's context is stored in GFXs under that page's index. The
' layout, rectangle, line and image calls draw on the current context and first create a portrait
' A4 page if there is none; DrawSmallCapsText draws on whatever context is current. Text is drawn
' with a primary font plus a fallback font for characters above code 255, and SetFont always sets
' the two together. Page numbers are stamped last by revisiting each stored context, then the
' document is saved to a file or streamed as the HTTP response.
Imports PdfSharp.Drawing.Layout
Imports System.IO
Imports System.Web

Public Class clsPDFSharpHelper

    ''' <summary>
    ''' The values match PdfSharp's XFontStyle flags, but _SetFont handles only these six single
    ''' values; combinations such as Bold Or Underline (5) match none of its cases.
    ''' </summary>
    Public Enum PDFFontStyle
        Regular = 0
        Bold = 1
        Italic = 2
        BoldItalic = 3
        Underline = 4
        Strikeout = 8
        '(there are others, but we don't need them for PDF)
    End Enum
    ''' <summary>
    ''' SetFont maps these to PdfFontEmbedding; any value not listed here falls back to
    ''' PdfFontEmbedding.Default.
    ''' </summary>
    Public Enum PDFFontEmbed
        Default_Embed = 0
        No_Embed = 1
        Always_Embed = 2
        Automatic_Embed = 4
    End Enum

    ''' <summary>
    ''' CurPage is also the loop variable of both AddPageNumbers methods, so after either one runs
    ''' it holds the last page of the document.
    ''' </summary>
    Private Doc As New PdfSharp.Pdf.PdfDocument
    Private CurPage As PdfSharp.Pdf.PdfPage = Nothing
    Private GFX As PdfSharp.Drawing.XGraphics = Nothing
    ''' <summary>
    ''' Entry i holds the context for page i (zero-based), written by both page-creation methods and
    ''' read back by both AddPageNumbers methods.
    ''' </summary>
    Private GFXs() As PdfSharp.Drawing.XGraphics  'track graphics context for each page, to speed up the adding of page numbers after PDF is entirely drawn
    ''Takes like 30 seconds to add the page numbers, would otherwise be instant

    Private Font As PdfSharp.Drawing.XFont
    ''' <summary>
    ''' Snapshot made by SaveCurrentFont; it stays set after LoadSavedFont, so one snapshot can be
    ''' restored any number of times.
    ''' </summary>
    Private SavedFont As PdfSharp.Drawing.XFont = Nothing
    ''' <summary>
    ''' Every text path uses it together with Font: the formatter receives both, and the small-caps
    ''' code switches to it per character.
    ''' </summary>
    Private Font_FallbackUnicode As PdfSharp.Drawing.XFont  'required for displaying unicode chars, such as euro, yen, arabic chars
    Private SavedFont_FallbackUnicode As PdfSharp.Drawing.XFont

    ''' <summary>
    ''' Added to the line advance in both text paths: the formatter's vertical offset and the
    ''' per-line step in DrawSmallCapsText.
    ''' </summary>
    Public VerticalOffset_GlobalOffset As Double = 0 '09/11/2012, Adding Global Line Spacing adjustment (if needed)

    ''' <summary>
    ''' The Boolean from SetFont is ignored here; if font creation fails, the affected font field
    ''' stays Nothing until a later SetFont succeeds.
    ''' </summary>
    Public Sub New()
        SetFont("Arial", "Arial Unicode MS", 12, PDFFontStyle.Regular, PDFFontEmbed.Always_Embed)
    End Sub

    ''' <summary>
    ''' Both font references are captured together so LoadSavedFont restores a matching
    ''' primary/fallback pair.
    ''' </summary>
    Sub SaveCurrentFont()
        SavedFont = Font
        SavedFont_FallbackUnicode = Font_FallbackUnicode
    End Sub
    ''' <summary>
    ''' Does nothing before the first SaveCurrentFont, because both snapshots start out Nothing.
    ''' </summary>
    Sub LoadSavedFont()
        If SavedFont IsNot Nothing Then Font = SavedFont
        If SavedFont_FallbackUnicode IsNot Nothing Then Font_FallbackUnicode = SavedFont_FallbackUnicode
    End Sub

    ''' <summary>
    ''' Call after all pages exist; every page must have come from PDF_NewPage or
    ''' PDF_NewPage_FromTemplate, otherwise GFXs has no context at that index.
    ''' </summary>
    Public Sub AddPageNumbers(PageNoPosX As Double, PageNoPosY As Double, Optional ByVal PageNumberStr As String = "Page {CurPageNo} of {TotalPages}")
        Dim PN As Integer = 0
        Dim TP As Integer = Doc.Pages.Count
        ' PN counts pages from 1, so page 3 of 10 turns the default pattern into "Page 3 of 10"; Y
        ' is reset for each page because LayoutText moves it down.
        For Each CurPage In Doc.Pages
            PN += 1
            Dim Y As Double = PageNoPosY

            ' Reusing the stored context draws onto the existing page instead of adding a new one;
            ' it also leaves GFX pointing at the last page afterwards.
            Me.GFX = Me.GFXs(PN - 1) 'quicker than calling PDF_NewPage

            ' Fixed 400-point width, a MaxYPos of 99999 so the height check never stops it,
            ' near-black colour 1,1,1, and DoNotBreak False so the text is always placed.
            Call LayoutText(Replace(Replace(PageNumberStr, "{CurPageNo}", PN), "{TotalPages}", TP), PageNoPosX, Y, 400, 99999, 1, 1, 1, False)
        Next
    End Sub
    ''' <summary>
    ''' Same loop as AddPageNumbers, but each page's label goes through DrawSmallCapsText with the
    ''' given small-caps settings.
    ''' </summary>
    Public Sub AddPageNumbers_SmallCapsText(PageNoPosX As Double, PageNoPosY As Double, Optional ByVal PageNumberStr As String = "Page {CurPageNo} of {TotalPages}", Optional ByVal SmallCapsPct As Double = 0.7, Optional ByVal SmallCapsLineHeightOffset As Double = 3, Optional SmallCapsBold As Boolean = True, Optional HorizontalCharOffset As Double = 0, Optional VerticalOffset As Double = 0)
        Dim PN As Integer = 0
        Dim TP As Integer = Doc.Pages.Count
        For Each CurPage In Doc.Pages
            PN += 1
            Dim X As Double = PageNoPosX
            Dim Y As Double = PageNoPosY

            ' DrawSmallCapsText does not create a page or context itself, so the stored context
            ' must be set here before drawing.
            Me.GFX = Me.GFXs(PN - 1) 'quicker than calling PDF_NewPage

            ' X and Y are fresh locals for each page because DrawSmallCapsText advances both
            ' through ByRef.
            DrawSmallCapsText(Replace(Replace(PageNumberStr, "{CurPageNo}", PN), "{TotalPages}", TP), X, Y, 400, 1, 1, 1, SmallCapsPct, SmallCapsLineHeightOffset, SmallCapsBold, HorizontalCharOffset, VerticalOffset)
        Next
    End Sub

    ''' <summary>
    ''' Empty strings are the defaults for both passwords; each permission flag drives two related
    ''' PdfSharp settings.
    ''' </summary>
    Public Sub PDF_Settings(Optional ByVal UserPassword As String = "", Optional ByVal OwnerPassword As String = "", Optional ByVal PermitExtractContent As Boolean = True, Optional ByVal PermitModifyDocument As Boolean = True, Optional ByVal PermitPrint As Boolean = True)

        Doc.SecuritySettings.UserPassword = UserPassword
        Doc.SecuritySettings.OwnerPassword = OwnerPassword
        Doc.SecuritySettings.PermitAccessibilityExtractContent = PermitExtractContent
        ' Extraction for accessibility and normal extraction are switched together, as are
        ' full-quality and normal printing below.
        Doc.SecuritySettings.PermitExtractContent = PermitExtractContent
        Doc.SecuritySettings.PermitFullQualityPrint = PermitPrint
        Doc.SecuritySettings.PermitPrint = PermitPrint
        Doc.SecuritySettings.PermitModifyDocument = PermitModifyDocument

    End Sub

    ''' <summary>
    ''' Defaults to Portrait and A4 size paper
    ''' </summary>
    Public Sub PDF_NewPage(Optional ByVal Portrait As Boolean = True, Optional ByVal PageSize As String = "A4")

        ' Orientation and size are set on a fresh page before it is added to the document.
        Me.CurPage = New PdfSharp.Pdf.PdfPage

        If Portrait Then
            Me.CurPage.Orientation = PdfSharp.PageOrientation.Portrait
        Else
            Me.CurPage.Orientation = PdfSharp.PageOrientation.Landscape
        End If

        ' Matched case-insensitively; a string other than "a4" or "letter" leaves the page at
        ' PdfSharp's default size.
        Select Case LCase(PageSize)
            Case "a4" : Me.CurPage.Size = PdfSharp.PageSize.A4
            Case "letter" : Me.CurPage.Size = PdfSharp.PageSize.Letter
        End Select

        ' AddPage returns the page that is actually part of Doc, and the context must be made from
        ' that one.
        Me.CurPage = Me.Doc.AddPage(Me.CurPage)

        Me.GFX = PdfSharp.Drawing.XGraphics.FromPdfPage(CurPage)


        ' The array grows with every new page; the slot at Count - 1 matches the new page's
        ' zero-based index, which the AddPageNumbers methods use.
        ReDim Preserve Me.GFXs(Doc.Pages.Count)
        Me.GFXs(Doc.Pages.Count - 1) = Me.GFX

    End Sub
    ''' <summary>
    ''' The template file is opened again on every call, and the chosen page is copied in as a new
    ''' page of this document.
    ''' </summary>
    Public Sub PDF_NewPage_FromTemplate(PDFTemplateFilePath As String, PageNoToImport As Integer)

        Dim templateDoc As PdfSharp.Pdf.PdfDocument
        ' Import mode is what PdfSharp requires for pages that are added to another document.
        templateDoc = PdfSharp.Pdf.IO.PdfReader.Open(PDFTemplateFilePath, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)

        ' Clamps the 1-based page number: 0 or less becomes 1, and asking for page 5 of a 3-page
        ' template gives page 3.
        If PageNoToImport <= 0 Then PageNoToImport = 1
        If PageNoToImport > templateDoc.Pages.Count Then PageNoToImport = templateDoc.Pages.Count

        Me.CurPage = templateDoc.Pages(PageNoToImport - 1)
        Me.CurPage = Me.Doc.AddPage(Me.CurPage)

        Me.GFX = PdfSharp.Drawing.XGraphics.FromPdfPage(CurPage)

        ReDim Preserve Me.GFXs(Doc.Pages.Count)
        Me.GFXs(Doc.Pages.Count - 1) = Me.GFX
    End Sub

    ''' <summary>
    ''' Sets both fonts at once with the same size, style and embedding; only the family differs.
    ''' </summary>
    Function SetFont(FontName As String, FontName_FallbackUnicode As String, ByVal FontSize As Double, FontStyle As PDFFontStyle, EmbedOption As PDFFontEmbed) As Boolean

        Dim Embed As PdfSharp.Pdf.PdfFontEmbedding
        Select Case EmbedOption
            Case PDFFontEmbed.Default_Embed : Embed = PdfSharp.Pdf.PdfFontEmbedding.Default
            Case PDFFontEmbed.No_Embed : Embed = PdfSharp.Pdf.PdfFontEmbedding.None
            Case PDFFontEmbed.Always_Embed : Embed = PdfSharp.Pdf.PdfFontEmbedding.Always
            Case PDFFontEmbed.Automatic_Embed : Embed = PdfSharp.Pdf.PdfFontEmbedding.Automatic
            Case Else : Embed = PdfSharp.Pdf.PdfFontEmbedding.Default
        End Select

        ' And, not AndAlso, so the fallback font is attempted even when the primary fails; the
        ' result is True only if both succeed.
        Return _SetFont(FontName, FontSize, FontStyle, Embed, False) And _SetFont(FontName_FallbackUnicode, FontSize, FontStyle, Embed, True)

    End Function


    ''' <summary>
    ''' Builds one XFont and stores it in Font or Font_FallbackUnicode, always with Unicode
    ''' encoding.
    ''' </summary>
    Private Function _SetFont(ByVal FontName As String, ByVal FontSize As Double, ByVal FontStyle As PDFFontStyle, FontEmbed As PdfSharp.Pdf.PdfFontEmbedding, SetAsFallbackUnicode As Boolean) As Boolean
        On Error GoTo L2

        ' Size is clamped to 1 to 200 points, so 0 becomes 1 and 250 becomes 200.
        If FontSize <= 0 Then FontSize = 1
        If FontSize > 200 Then FontSize = 200

        Dim FontOpt As New PdfSharp.Drawing.XPdfFontOptions(PdfSharp.Pdf.PdfFontEncoding.Unicode, FontEmbed)
        ' A style that matches no case leaves the target font unchanged and still returns True.
        If SetAsFallbackUnicode Then
            Select Case FontStyle
                Case PDFFontStyle.Regular : Me.Font_FallbackUnicode = New PdfSharp.Drawing.XFont(FontName, FontSize, PdfSharp.Drawing.XFontStyle.Regular, FontOpt)
                Case PDFFontStyle.Bold : Me.Font_FallbackUnicode = New PdfSharp.Drawing.XFont(FontName, FontSize, PdfSharp.Drawing.XFontStyle.Bold, FontOpt)
                Case PDFFontStyle.Italic : Me.Font_FallbackUnicode = New PdfSharp.Drawing.XFont(FontName, FontSize, PdfSharp.Drawing.XFontStyle.Italic, FontOpt)
                Case PDFFontStyle.BoldItalic : Me.Font_FallbackUnicode = New PdfSharp.Drawing.XFont(FontName, FontSize, PdfSharp.Drawing.XFontStyle.Bold Or PdfSharp.Drawing.XFontStyle.Italic, FontOpt)
                Case PDFFontStyle.Underline : Me.Font_FallbackUnicode = New PdfSharp.Drawing.XFont(FontName, FontSize, PdfSharp.Drawing.XFontStyle.Underline, FontOpt)
                Case PDFFontStyle.Strikeout : Me.Font_FallbackUnicode = New PdfSharp.Drawing.XFont(FontName, FontSize, PdfSharp.Drawing.XFontStyle.Strikeout, FontOpt)
            End Select
        Else
            Select Case FontStyle
                Case PDFFontStyle.Regular : Me.Font = New PdfSharp.Drawing.XFont(FontName, FontSize, PdfSharp.Drawing.XFontStyle.Regular, FontOpt)
                Case PDFFontStyle.Bold : Me.Font = New PdfSharp.Drawing.XFont(FontName, FontSize, PdfSharp.Drawing.XFontStyle.Bold, FontOpt)
                Case PDFFontStyle.Italic : Me.Font = New PdfSharp.Drawing.XFont(FontName, FontSize, PdfSharp.Drawing.XFontStyle.Italic, FontOpt)
                Case PDFFontStyle.BoldItalic : Me.Font = New PdfSharp.Drawing.XFont(FontName, FontSize, PdfSharp.Drawing.XFontStyle.Bold Or PdfSharp.Drawing.XFontStyle.Italic, FontOpt)
                Case PDFFontStyle.Underline : Me.Font = New PdfSharp.Drawing.XFont(FontName, FontSize, PdfSharp.Drawing.XFontStyle.Underline, FontOpt)
                Case PDFFontStyle.Strikeout : Me.Font = New PdfSharp.Drawing.XFont(FontName, FontSize, PdfSharp.Drawing.XFontStyle.Strikeout, FontOpt)
            End Select
        End If

        Return True

' Any exception while creating the font, such as an unavailable family, lands here and reports
' False without changing the target field.
L2:     Return False

    End Function

    ''' <summary>
    ''' Draws Text one character at a time with lowercase letters shown as smaller capitals,
    ''' wrapping at phrase boundaries within Width; Text is consumed to empty, X ends after the last
    ''' glyph and Y ends one line below the last line.
    ''' </summary>
    Public Sub DrawSmallCapsText(ByRef Text As String, ByRef X As Double, ByRef Y As Double, Width As Double, ColorR As Integer, ColorG As Integer, ColorB As Integer, Optional SmallCapsPct As Double = 0.7, Optional SmallCapsLineHeightOffset As Double = 3, Optional SmallCapsBold As Boolean = True, Optional ByVal HorizontalCharOffset As Double = 0, Optional VerticalOffset As Double = 0, Optional EmbedOption As PDFFontEmbed = PDFFontEmbed.Always_Embed)
        ' SetFont overwrites the shared font fields, so the current pair is kept here and restored
        ' after the small fonts are made.
        Dim MidFont As PdfSharp.Drawing.XFont = Me.Font
        Dim MidFont_FallbackUnicode As PdfSharp.Drawing.XFont = Me.Font_FallbackUnicode

        ' The small fonts are always Bold or Regular at Size times SmallCapsPct, whatever the
        ' current style: 12 points times 0.7 gives 8.4 points.
        If SmallCapsBold Then
            SetFont(Me.Font.Name, Me.Font_FallbackUnicode.Name, Me.Font.Size * SmallCapsPct, PDFFontStyle.Bold, EmbedOption)
        Else
            SetFont(Me.Font.Name, Me.Font_FallbackUnicode.Name, Me.Font.Size * SmallCapsPct, PDFFontStyle.Regular, EmbedOption)
        End If
        Dim SmallCapsFont As PdfSharp.Drawing.XFont = Me.Font
        Dim SmallCapsFont_FallbackUnicode As PdfSharp.Drawing.XFont = Me.Font_FallbackUnicode

        ' Restoring here means later calls see the original fonts; the small ones live only in the
        ' local variables.
        Me.Font = MidFont
        Me.Font_FallbackUnicode = MidFont_FallbackUnicode

        ' Wrapped lines return to the starting X; RightBound is the edge every measured phrase is
        ' tested against.
        Dim FirstLine As Boolean = True
        Dim LeftBound As Double = X
        Dim RightBound As Double = X + Width
        Do While Len(Text) > 0

            Dim CurPhrase As String = _GetNextPhrase(Text)
            ' Only the first phrase is left-trimmed, so leading spaces in Text never push the
            ' opening of the first line right.
            If FirstLine Then CurPhrase = LTrim(CurPhrase) 'If line wrap occurs on first phrase, then trim the leading spaces at that point

            ' The first phrase is always drawn on the current line, even when it is wider than
            ' Width; later phrases are drawn there only if their measured width still fits.
            If FirstLine Or _MeasureSmallCapsWidth(CurPhrase, MidFont, MidFont_FallbackUnicode, SmallCapsFont, SmallCapsFont_FallbackUnicode, HorizontalCharOffset) + X <= RightBound Then
                _DrawSmallCaps(CurPhrase, MidFont, MidFont_FallbackUnicode, SmallCapsFont, SmallCapsFont_FallbackUnicode, X, Y, ColorR, ColorG, ColorB, SmallCapsLineHeightOffset, HorizontalCharOffset)
            ElseIf _MeasureSmallCapsWidth(RTrim(CurPhrase), MidFont, MidFont_FallbackUnicode, SmallCapsFont, SmallCapsFont_FallbackUnicode, HorizontalCharOffset) + X <= RightBound Then
                _DrawSmallCaps(RTrim(CurPhrase), MidFont, MidFont_FallbackUnicode, SmallCapsFont, SmallCapsFont_FallbackUnicode, X, Y, ColorR, ColorG, ColorB, SmallCapsLineHeightOffset, HorizontalCharOffset)
            Else
                ' Wrapping steps down one full-size line height plus both offsets; the phrase is
                ' then drawn whole at the left bound, even if it still overflows.
                X = LeftBound
                Y += MidFont.GetHeight + VerticalOffset + Me.VerticalOffset_GlobalOffset
                _DrawSmallCaps(CurPhrase, MidFont, MidFont_FallbackUnicode, SmallCapsFont, SmallCapsFont_FallbackUnicode, X, Y, ColorR, ColorG, ColorB, SmallCapsLineHeightOffset, HorizontalCharOffset)
            End If

            FirstLine = False
        Loop

        ' After the last phrase, Y moves one more line down so the caller can continue beneath
        ' this text.
        Y += MidFont.GetHeight + VerticalOffset + Me.VerticalOffset_GlobalOffset

    End Sub
    ''' <summary>
    ''' Lowercase characters become uppercase in the small font, drawn SmallCapsLineHeightOffset
    ''' points lower to sit near the full-size baseline; every other character uses the full-size
    ''' font.
    ''' </summary>
    Private Sub _DrawSmallCaps(ByVal Text As String, ByRef FullSize As PdfSharp.Drawing.XFont, ByRef FullSize_FallbackUnicode As PdfSharp.Drawing.XFont, ByRef SmallCapsSize As PdfSharp.Drawing.XFont, ByRef SmallCapsSize_FallbackUnicode As PdfSharp.Drawing.XFont, ByRef X As Double, ByVal Y As Double, ColorR As Integer, ColorG As Integer, ColorB As Integer, SmallCapsLineHeightOffset As Double, HorizontalCharOffset As Double)
        If Len(Text) > 0 Then

            Dim CurChar As Char() = Text.ToCharArray
            For i As Integer = LBound(CurChar) To UBound(CurChar)
                ' Characters above code 255 use the fallback pair of fonts, and the rest use the
                ' primary pair.
                If ContainsUnicodeCharacter(CurChar(i)) Then
                    ' Each glyph advances X by its measured width plus HorizontalCharOffset; the
                    ' caller sees the new X through ByRef.
                    If Char.IsLower(CurChar(i)) Then
                        Me.GFX.DrawString(Char.ToUpper(CurChar(i)), SmallCapsSize_FallbackUnicode, GetBrush(ColorR, ColorG, ColorB), X, Y + (SmallCapsLineHeightOffset), PdfSharp.Drawing.XStringFormats.TopLeft)
                        X += GFX.MeasureString(Char.ToUpper(CurChar(i)), SmallCapsSize_FallbackUnicode).Width + HorizontalCharOffset
                    Else
                        Me.GFX.DrawString(CurChar(i), FullSize_FallbackUnicode, GetBrush(ColorR, ColorG, ColorB), X, Y, PdfSharp.Drawing.XStringFormats.TopLeft)
                        X += GFX.MeasureString(CurChar(i), FullSize_FallbackUnicode).Width + HorizontalCharOffset
                    End If
                Else
                    If Char.IsLower(CurChar(i)) Then
                        Me.GFX.DrawString(Char.ToUpper(CurChar(i)), SmallCapsSize, GetBrush(ColorR, ColorG, ColorB), X, Y + (SmallCapsLineHeightOffset), PdfSharp.Drawing.XStringFormats.TopLeft)
                        X += GFX.MeasureString(Char.ToUpper(CurChar(i)), SmallCapsSize).Width + HorizontalCharOffset
                    Else
                        Me.GFX.DrawString(CurChar(i), FullSize, GetBrush(ColorR, ColorG, ColorB), X, Y, PdfSharp.Drawing.XStringFormats.TopLeft)
                        X += GFX.MeasureString(CurChar(i), FullSize).Width + HorizontalCharOffset
                    End If
                End If
            Next

        End If
    End Sub
    ''' <summary>
    ''' Must apply the same font choice and per-character offset as _DrawSmallCaps, because
    ''' DrawSmallCapsText decides where to wrap from this width.
    ''' </summary>
    Private Function _MeasureSmallCapsWidth(ByVal Text As String, ByRef FullSize As PdfSharp.Drawing.XFont, ByRef FullSize_FallbackUnicode As PdfSharp.Drawing.XFont, ByRef SmallCapsSize As PdfSharp.Drawing.XFont, ByRef SmallCapsSize_FallbackUnicode As PdfSharp.Drawing.XFont, ByVal HorizontalCharOffset As Double) As Double
        Dim RetWidth As Double = 0
        If Len(Text) > 0 Then

            Dim CurChar As Char() = Text.ToCharArray
            For i As Integer = LBound(CurChar) To UBound(CurChar)
                If ContainsUnicodeCharacter(CurChar(i)) Then
                    If Char.IsLower(CurChar(i)) Then
                        RetWidth += GFX.MeasureString(Char.ToUpper(CurChar(i)), SmallCapsSize_FallbackUnicode).Width + HorizontalCharOffset
                    Else
                        RetWidth += GFX.MeasureString(CurChar(i), FullSize_FallbackUnicode).Width + HorizontalCharOffset
                    End If
                Else
                    If Char.IsLower(CurChar(i)) Then
                        RetWidth += GFX.MeasureString(Char.ToUpper(CurChar(i)), SmallCapsSize).Width + HorizontalCharOffset
                    Else
                        RetWidth += GFX.MeasureString(CurChar(i), FullSize).Width + HorizontalCharOffset
                    End If
                End If
            Next

        Else

            Return 0
        End If
        Return RetWidth
    End Function
    ''' <summary>
    ''' Breaks at whichever comes first, a space or a hyphen: "well-known fact" gives "well-", then
    ''' "known ", then "fact".
    ''' </summary>
    Private Function _GetNextPhrase(ByRef Text As String) As String 'returns the next phrase in the string (also includes the following space, if present)
        'removes this phrase from the original passed string and also returns the original passed string with the 
        'phrase subtracted/removed from it and the following spaces removed as leading spaces

        On Error Resume Next

        If Len(Text) > 0 Then

            ' InStr is 1-based and returns 0 when the character is absent, so a value above 0
            ' means it was found.
            Dim PosSpace As Integer = InStr(Text, " ")
            Dim PosHyphen As Integer = InStr(Text, "-")

            ' Only the delimiter itself is removed from Text, so with "a  b" the second space
            ' comes back alone as the next phrase.
            If PosSpace > 0 And PosHyphen > 0 Then
                If PosSpace < PosHyphen Then
                    'find the next space, that's our phrase linebreak
                    _GetNextPhrase = Mid(Text, 1, PosSpace)
                    Text = Mid(Text, PosSpace + 1)
                Else
                    _GetNextPhrase = Mid(Text, 1, PosHyphen)
                    Text = Mid(Text, PosHyphen + 1)
                End If
            ElseIf PosSpace > 0 Then
                _GetNextPhrase = Mid(Text, 1, PosSpace)
                Text = Mid(Text, PosSpace + 1)
            ElseIf PosHyphen > 0 Then
                _GetNextPhrase = Mid(Text, 1, PosHyphen)
                Text = Mid(Text, PosHyphen + 1)
            Else
                ' No delimiter left: the rest of the text is a single phrase and Text becomes
                ' empty, which ends the caller's loop.
                _GetNextPhrase = Text
                Text = ""
            End If

        Else
            _GetNextPhrase = ""
        End If
    End Function

    ''' <summary>
    ''' Left-aligned with markup processing off; all four public layout entry points share the same
    ''' worker and differ only in markup and alignment.
    ''' </summary>
    Public Function LayoutText(ByRef Text As String, ByVal X As Double, ByRef Y As Double, Width As Double, MaxYPos As Double, ColorR As Integer, ColorG As Integer, ColorB As Integer, ByVal DoNotBreak As Boolean, Optional ByVal VerticalOffset As Double = 0, Optional DrawBoundingRectangle As Boolean = False, Optional TestSizingOnly As Boolean = False) As Boolean
        'Returns true if the string was succesfully printed

        Return __LayoutText_ProcessMarkup(Text, X, Y, Width, MaxYPos, ColorR, ColorG, ColorB, DoNotBreak, VerticalOffset, DrawBoundingRectangle, TestSizingOnly, False, PdfSharp.Drawing.Layout.XParagraphAlignment.Left)

    End Function
    Public Function LayoutText_ProcessMarkup(ByRef Text As String, ByVal X As Double, ByRef Y As Double, Width As Double, MaxYPos As Double, ColorR As Integer, ColorG As Integer, ColorB As Integer, ByVal DoNotBreak As Boolean, Optional ByVal VerticalOffset As Double = 0, Optional DrawBoundingRectangle As Boolean = False, Optional TestSizingOnly As Boolean = False, Optional processBoldMarkup As Boolean = False) As Boolean
        'Returns true if the string was succesfully printed

        Return __LayoutText_ProcessMarkup(Text, X, Y, Width, MaxYPos, ColorR, ColorG, ColorB, DoNotBreak, VerticalOffset, DrawBoundingRectangle, TestSizingOnly, processBoldMarkup, PdfSharp.Drawing.Layout.XParagraphAlignment.Left)

    End Function
    Public Function LayoutText_AlignRight(ByRef Text As String, ByVal X As Double, ByRef Y As Double, Width As Double, MaxYPos As Double, ColorR As Integer, ColorG As Integer, ColorB As Integer, ByVal DoNotBreak As Boolean, Optional ByVal VerticalOffset As Double = 0, Optional DrawBoundingRectangle As Boolean = False, Optional TestSizingOnly As Boolean = False, Optional processBoldMarkup As Boolean = False) As Boolean
        'Returns true if the string was succesfully printed

        Return __LayoutText_ProcessMarkup(Text, X, Y, Width, MaxYPos, ColorR, ColorG, ColorB, DoNotBreak, VerticalOffset, DrawBoundingRectangle, TestSizingOnly, processBoldMarkup, PdfSharp.Drawing.Layout.XParagraphAlignment.Right)

    End Function
    Public Function LayoutText_AlignCenter(ByRef Text As String, ByVal X As Double, ByRef Y As Double, Width As Double, MaxYPos As Double, ColorR As Integer, ColorG As Integer, ColorB As Integer, ByVal DoNotBreak As Boolean, Optional ByVal VerticalOffset As Double = 0, Optional DrawBoundingRectangle As Boolean = False, Optional TestSizingOnly As Boolean = False, Optional processBoldMarkup As Boolean = False) As Boolean
        'Returns true if the string was succesfully printed

        Return __LayoutText_ProcessMarkup(Text, X, Y, Width, MaxYPos, ColorR, ColorG, ColorB, DoNotBreak, VerticalOffset, DrawBoundingRectangle, TestSizingOnly, processBoldMarkup, PdfSharp.Drawing.Layout.XParagraphAlignment.Center)

    End Function

    ''' <summary>
    ''' Lays out Text in the box from Y down to MaxYPos; on success Y advances by the height used
    ''' and Text keeps only what did not fit, so a caller can continue it on a new page.
    ''' </summary>
    Private Function __LayoutText_ProcessMarkup(ByRef Text As String, ByVal X As Double, ByRef Y As Double, Width As Double, MaxYPos As Double, ColorR As Integer, ColorG As Integer, ColorB As Integer, ByVal DoNotBreak As Boolean, Optional ByVal VerticalOffset As Double = 0, Optional DrawBoundingRectangle As Boolean = False, Optional TestSizingOnly As Boolean = False, Optional processBoldMarkup As Boolean = False, Optional Alignment As XParagraphAlignment = XParagraphAlignment.Left) As Boolean
        'Returns true if the string was succesfully printed

        Dim RetVal As Boolean = False

        ' No vertical room left: returns False with Text and Y unchanged.
        If MaxYPos <= Y Then Return False

        EnsurePageContext()

        ' The box height is the space left down to MaxYPos; with the page numbers' 99999 limit it
        ' is effectively unbounded.
        Dim Rec As New PdfSharp.Drawing.XRect(X, Y, Width, (MaxYPos - Y))
        Dim LF As New XTextFormatter(Me.GFX)

        LF.Alignment = Alignment

        '09/11/2012, Adding Global Line Spacing adjustment (if needed)
        VerticalOffset += Me.VerticalOffset_GlobalOffset

        ' VerticalOffset is ByVal, so adding the global offset above does not change the caller's
        ' value. The two DrawString calls differ only in the True/False argument, and this first
        ' call's result decides whether anything more happens.
        RetVal = LF.DrawString(Text, Me.Font, Me.Font_FallbackUnicode, GetBrush(ColorR, ColorG, ColorB), Rec, PdfSharp.Drawing.XStringFormats.TopLeft, VerticalOffset, True, processBoldMarkup)
        ' With DoNotBreak set, text that the first call does not accept is left alone: nothing
        ' changes and False is returned.
        If RetVal Or Not DoNotBreak Then

            If Not TestSizingOnly Then RetVal = LF.DrawString(Text, Me.Font, Me.Font_FallbackUnicode, GetBrush(ColorR, ColorG, ColorB), Rec, PdfSharp.Drawing.XStringFormats.TopLeft, VerticalOffset, False, processBoldMarkup)

            ' FinalYPos is used as a height measured from the box top, so it both advances the
            ' caller's Y and shrinks the box to the space used.
            Y += LF.FinalYPos
            Rec.Height = LF.FinalYPos

            ' Mid is 1-based, so the text from RemainingTextStartIndex onward stays for the next
            ' call; 0 means nothing is left.
            If LF.RemainingTextStartIndex > 0 Then
                Text = Mid(Text, LF.RemainingTextStartIndex)
            Else
                Text = ""
            End If

            ' The outline is drawn after the box has shrunk, so it frames only the height used, in
            ' the text colour and 1 point wide.
            If DrawBoundingRectangle Then
                Dim thisPen As New PdfSharp.Drawing.XPen(GetColor(ColorR, ColorG, ColorB), 1)
                Me.GFX.DrawRectangle(thisPen, Rec)
            End If

        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Outline only. The three overloads differ by argument count: 8 for outline, 7 for fill, 11
    ''' for both.
    ''' </summary>
    Public Sub DrawRectangle(ByVal X As Double, ByVal Y As Double, Width As Double, Height As Double, ColorR As Integer, ColorG As Integer, ColorB As Integer, LineWidth As Double)
        EnsurePageContext()
        Dim thisPen As New PdfSharp.Drawing.XPen(GetColor(ColorR, ColorG, ColorB), LineWidth)
        Me.GFX.DrawRectangle(thisPen, X, Y, Width, Height)
    End Sub
    ''' <summary>
    ''' Fill only, using the same colour clamping as all other drawing.
    ''' </summary>
    Public Sub DrawRectangle(ByVal X As Double, ByVal Y As Double, Width As Double, Height As Double, FillColorR As Integer, FillColorG As Integer, FillColorB As Integer)
        'draws a rectangle with a fill color and no outline
        EnsurePageContext()
        Dim thisFill As New PdfSharp.Drawing.XSolidBrush(GetColor(FillColorR, FillColorG, FillColorB))
        Me.GFX.DrawRectangle(thisFill, X, Y, Width, Height)
    End Sub
    ''' <summary>
    ''' The fill is drawn first, so the outline stays on top of it.
    ''' </summary>
    Public Sub DrawRectangle(ByVal X As Double, ByVal Y As Double, Width As Double, Height As Double, LineColorR As Integer, LineColorG As Integer, LineColorB As Integer, LineWidth As Double, FillColorR As Integer, FillColorG As Integer, FillColorB As Integer)
        'draws a rectangle with a fill color and an outline
        EnsurePageContext()
        Dim thisFill As New PdfSharp.Drawing.XSolidBrush(GetColor(FillColorR, FillColorG, FillColorB))
        Dim thisPen As New PdfSharp.Drawing.XPen(GetColor(LineColorR, LineColorG, LineColorB), LineWidth)
        Me.GFX.DrawRectangle(thisFill, X, Y, Width, Height)
        Me.GFX.DrawRectangle(thisPen, X, Y, Width, Height)
    End Sub

    ''' <summary>
    ''' Coordinates are in points with the origin at the top left of the page, as XGraphics uses by
    ''' default.
    ''' </summary>
    Public Sub DrawLine(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double, ColorR As Integer, ColorG As Integer, ColorB As Integer, LineWidth As Double)
        EnsurePageContext()
        Dim thisPen As New PdfSharp.Drawing.XPen(GetColor(ColorR, ColorG, ColorB), LineWidth)
        Me.GFX.DrawLine(thisPen, X1, Y1, X2, Y2)
    End Sub

    ''' <summary>
    ''' Scales the image within the optional bounds, where 0 means no bound; DrawnWidth and
    ''' DrawnHeight return the final size even when TestSizingOnly skips drawing.
    ''' </summary>
    Public Function DrawImage(ByVal Filename As String, ByVal XPos As Double, ByVal YPos As Double, Optional KeepAspectRatio As Boolean = True, Optional ByVal MinWidth As Double = 0, Optional ByVal MaxWidth As Double = 0, Optional ByVal MinHeight As Double = 0, Optional ByVal MaxHeight As Double = 0, Optional ByRef DrawnWidth As Double = 0, Optional ByRef DrawnHeight As Double = 0, Optional TestSizingOnly As Boolean = False, Optional ByRef ErrMsg As String = "") As Boolean
        On Error GoTo L0

        Dim RetVal As Boolean = False

        Dim Img As PdfSharp.Drawing.XImage
        ' The image's own size in points is the starting size before any bounds apply.
        Img = PdfSharp.Drawing.XImage.FromFile(Filename)
        DrawnWidth = Img.PointWidth
        DrawnHeight = Img.PointHeight

        ' The bounds apply in a fixed order (min width, max width, min height, max height), so a
        ' later one can undo an earlier one: a 200x100 image with MaxWidth 100 becomes 100x50,
        ' then MinHeight 60 makes it 120x60.
        If MinWidth > 0 And DrawnWidth < MinWidth Then
            If KeepAspectRatio Then DrawnHeight = (DrawnHeight * MinWidth / DrawnWidth)
            DrawnWidth = MinWidth
        End If
        If MaxWidth > 0 And DrawnWidth > MaxWidth Then
            If KeepAspectRatio Then DrawnHeight = (DrawnHeight * MaxWidth / DrawnWidth)
            DrawnWidth = MaxWidth
        End If
        ' With KeepAspectRatio off, only the dimension being corrected changes.
        If MinHeight > 0 And DrawnHeight < MinHeight Then
            If KeepAspectRatio Then DrawnWidth = (DrawnWidth * MinHeight / DrawnHeight)
            DrawnHeight = MinHeight
        End If
        If MaxHeight > 0 And DrawnHeight > MaxHeight Then
            If KeepAspectRatio Then DrawnWidth = (DrawnWidth * MaxHeight / DrawnHeight)
            DrawnHeight = MaxHeight
        End If

        ' A page is created only when actually drawing, so a sizing test alone never adds a page.
        If Not TestSizingOnly Then
            EnsurePageContext()
            Me.GFX.DrawImage(Img, XPos, YPos, DrawnWidth, DrawnHeight)
        End If

        Img.Dispose()
        Return True

' Any error from loading, scaling or drawing is reported through ErrMsg with its number and
' description, and the result is False.
L0:     ErrMsg = "Err in DrawImage " & Err.Number & ": " & Err.Description
        If Img IsNot Nothing Then Img.Dispose()
        Return False

    End Function

    ''' <summary>
    ''' Needs HttpContext.Current, so it works only inside an ASP.NET request; it replaces whatever
    ''' the response held and ends the request.
    ''' </summary>
    Public Sub SendPDF(ByVal Filename As String, ByVal ForceDownload As Boolean)
        Dim FS As New MemoryStream
        ' False keeps the memory stream open so its length and bytes can be read for the response
        ' below.
        Doc.Save(FS, False)
        HttpContext.Current.Response.Clear()
        HttpContext.Current.Response.Buffer = True

        ' ForceDownload sends a generic binary type as an attachment; otherwise the PDF is offered
        ' for inline display.
        If ForceDownload Then
            HttpContext.Current.Response.ContentType = "application/octet-stream"
            ' Uri.EscapeDataString percent-encodes the name, so non-ASCII file names fit the UTF-8
            ' filename* form of the header.
            HttpContext.Current.Response.AddHeader("Content-Disposition", "attachment; filename*=UTF-8''" & Uri.EscapeDataString(Filename))
        Else
            HttpContext.Current.Response.ContentType = "application/pdf"
            HttpContext.Current.Response.AddHeader("Content-Disposition", "inline; filename*=UTF-8''" & Uri.EscapeDataString(Filename))
        End If
        HttpContext.Current.Response.AddHeader("Content-Transfer-Encoding", "binary")
        HttpContext.Current.Response.AddHeader("Content-Length", FS.Length.ToString)
        HttpContext.Current.Response.AddHeader("Accept-Ranges", "none")
        HttpContext.Current.Response.BinaryWrite(FS.ToArray)
        HttpContext.Current.Response.Flush()
        FS.Close()
        ' Response.End stops processing of the request, so code after a SendPDF call does not run.
        HttpContext.Current.Response.End()
    End Sub
    ''' <summary>
    ''' File.Create overwrites any existing file at Filepath, and the Using block closes it even if
    ''' Save fails.
    ''' </summary>
    Public Sub SavePDF(ByVal Filepath As String)
        Using fs As FileStream = File.Create(Filepath)
            Doc.Save(fs, False)
        End Using
    End Sub

    ''' <summary>
    ''' Called before drawing so the first drawing call on an empty document starts a portrait A4
    ''' page; an existing page is never replaced.
    ''' </summary>
    Private Sub EnsurePageContext()
        If Me.CurPage Is Nothing Or Me.GFX Is Nothing Then PDF_NewPage(True, "A4") 'can add additional Page properties if we want, but by default lets just make "A4" and portrait
    End Sub

    ''' <summary>
    ''' Each call makes a new brush from the clamped colour.
    ''' </summary>
    Private Function GetBrush(ByVal R As Integer, ByVal G As Integer, ByVal B As Integer) As PdfSharp.Drawing.XSolidBrush
        On Error Resume Next
        Return New PdfSharp.Drawing.XSolidBrush(GetColor(R, G, B))
    End Function
    ''' <summary>
    ''' Clamps each channel to 0 to 255, so 300, -5, 0 becomes 255, 0, 0.
    ''' </summary>
    Private Function GetColor(ByVal R As Integer, ByVal G As Integer, ByVal B As Integer) As PdfSharp.Drawing.XColor
        'validate the r, g, b color values
        On Error Resume Next

        If R > 255 Then
            R = 255
        ElseIf R < 0 Then
            R = 0
        End If

        If G > 255 Then
            G = 255
        ElseIf G < 0 Then
            G = 0
        End If

        If B > 255 Then
            B = 255
        ElseIf B < 0 Then
            B = 0
        End If

        ' Pure black (0, 0, 0) is always changed to 1, 1, 1, so no colour passed through here ever
        ' comes out exactly zero.
        If R = 0 And G = 0 And B = 0 Then
            R = 1
            G = 1
            B = 1
        End If 'workaround for black text not rendering properly?

        Return PdfSharp.Drawing.XColor.FromArgb(R, G, B)
    End Function

    ''' <summary>
    ''' True if any character's code is above 255; an empty string gives False. The small-caps code
    ''' passes single Chars, which convert to one-character strings.
    ''' </summary>
    Public Function ContainsUnicodeCharacter(input As String) As Boolean
        Const MaxAnsiCode As Integer = 255

        ' AscW gives the UTF-16 code unit, so a character outside the Basic Multilingual Plane
        ' counts through its surrogates, both above 255.
        Return input.Any(Function(c) AscW(c) > MaxAnsiCode)
    End Function

End Class
