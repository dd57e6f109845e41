Imports PdfSharp.Drawing
Imports PdfSharp.Drawing.Layout

''' <summary>
''' The project's own text formatter for clsPDFSharpHelper (in the root namespace, so it comes before PDFsharp's own
''' XTextFormatter of the imported PdfSharp.Drawing.Layout): lays text out in a rectangle, line by line, breaking at
''' spaces and line feeds; characters above code 255 take the fallback font, &lt;b&gt;…&lt;/b&gt; bold on request.
''' </summary>
Public Class XTextFormatter
    Private ReadOnly Gfx As XGraphics
    Public Alignment As XParagraphAlignment = XParagraphAlignment.Left
    ''' <summary>Height of the lines laid out, from the rectangle's top.</summary>
    Public FinalYPos As Double
    ''' <summary>1-based position in the text of the first character that did not fit; 0 when all of it did.</summary>
    Public RemainingTextStartIndex As Integer

    Private Structure Glyph
        Dim C As Char, Pos As Integer, F As XFont, W As Double
    End Structure

    Public Sub New(Gfx As XGraphics)
        Me.Gfx = Gfx
    End Sub

    ''' <summary>Lines are Font's height plus LineSpacingOffset apart; True when the whole text fits (MeasureOnly: nothing is drawn).</summary>
    Public Function DrawString(Text As String, Font As XFont, FallbackFont As XFont, Brush As XBrush, Rect As XRect, Format As XStringFormat, LineSpacingOffset As Double, MeasureOnly As Boolean, ProcessBoldMarkup As Boolean) As Boolean
        Dim G As New List(Of Glyph), Bold As Boolean = False, BoldFonts As New Dictionary(Of XFont, XFont)
        Dim i As Integer = 0
        Do While i < Len(Text)
            If ProcessBoldMarkup AndAlso String.Compare(Text, i, "<b>", 0, 3, True) = 0 Then
                Bold = True : i += 3
            ElseIf ProcessBoldMarkup AndAlso String.Compare(Text, i, "</b>", 0, 4, True) = 0 Then
                Bold = False : i += 4
            Else
                Dim F As XFont = If(AscW(Text(i)) > 255, FallbackFont, Font)
                If Bold Then
                    If Not BoldFonts.ContainsKey(F) Then BoldFonts(F) = New XFont(F.Name, F.Size, F.Style Or XFontStyle.Bold, F.PdfOptions)
                    F = BoldFonts(F)
                End If
                If Text(i) <> vbCr Then G.Add(New Glyph With {.C = Text(i), .Pos = i, .F = F, .W = If(Text(i) = vbLf, 0, Gfx.MeasureString(Text(i), F).Width)})
                i += 1
            End If
        Loop

        Dim LineHeight As Double = Font.GetHeight + LineSpacingOffset, Y As Double = 0, S As Integer = 0
        Do While S < G.Count
            ' The line runs from S to E: up to a line feed, or to the last space before the width is passed (a longer word stays whole).
            Dim E As Integer = S, Cut As Integer = -1, W As Double = 0
            Do While E < G.Count AndAlso G(E).C <> vbLf
                If G(E).C = " "c Then
                    Cut = E
                ElseIf W + G(E).W > Rect.Width AndAlso Cut > S Then
                    E = Cut
                    Exit Do
                End If
                W += G(E).W
                E += 1
            Loop
            If Y + LineHeight > Rect.Height Then
                FinalYPos = Y
                RemainingTextStartIndex = G(S).Pos + 1
                Return False
            End If
            Dim Last As Integer = E
            Do While Last > S AndAlso G(Last - 1).C = " "c
                Last -= 1
            Loop
            If Not MeasureOnly Then DrawLine(G, S, Last, Rect, Y, Brush, Format)
            Y += LineHeight
            S = E
            If S < G.Count AndAlso G(S).C = vbLf Then
                S += 1
            Else
                Do While S < G.Count AndAlso G(S).C = " "c
                    S += 1
                Loop
            End If
        Loop
        FinalYPos = Y
        RemainingTextStartIndex = 0
        Return True
    End Function

    Private Sub DrawLine(G As List(Of Glyph), S As Integer, E As Integer, Rect As XRect, Y As Double, Brush As XBrush, Format As XStringFormat)
        Dim X As Double = Rect.X, Free As Double = Rect.Width
        For k As Integer = S To E - 1
            Free -= G(k).W
        Next
        If Alignment = XParagraphAlignment.Right Then X += Free
        If Alignment = XParagraphAlignment.Center Then X += Free / 2
        Do While S < E
            ' Each run of one font is drawn in one piece.
            Dim F As XFont = G(S).F, Run As String = "", RunW As Double = 0
            Do While S < E AndAlso G(S).F Is F
                Run &= G(S).C
                RunW += G(S).W
                S += 1
            Loop
            Gfx.DrawString(Run, F, Brush, X, Rect.Y + Y, Format)
            X += RunW
        Loop
    End Sub
End Class
