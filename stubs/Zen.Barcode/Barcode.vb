' Stand-in for Zen.Barcode.Core (Zen Barcode Rendering Framework): the factory, metrics and drawing that modBarcode calls.
' ZXing.Net encodes each symbology it has; the "C" forms add the symbology's check character.
Imports ZXing

Namespace Zen.Barcode
    ''' <summary>Same members in the same order as modBarcode.BarcodeSymbology, which is converted to this by number.</summary>
    Public Enum BarcodeSymbology
        Unknown = 0
        Code39NC
        Code39C
        Code93
        Code128
        Code11NC
        Code11C
        CodeEan13
        CodeEan8
        Code25StandardNC
        Code25StandardC
        Code25InterleavedNC
        Code25InterleavedC
        CodePdf417
        CodeQr
    End Enum

    Public Class BarcodeMetrics
        Public MaxHeight As Integer
        Public Scale As Integer = 1
    End Class

    Public Class BarcodeDrawFactory
        Public Shared Function GetSymbology(Symbology As BarcodeSymbology) As BarcodeDraw
            Select Case Symbology
                Case BarcodeSymbology.Code39NC, BarcodeSymbology.Code39C : Return New BarcodeDraw(BarcodeFormat.CODE_39, Symbology = BarcodeSymbology.Code39C)
                Case BarcodeSymbology.Code93 : Return New BarcodeDraw(BarcodeFormat.CODE_93, False)
                Case BarcodeSymbology.Code128 : Return New BarcodeDraw(BarcodeFormat.CODE_128, False)
                Case BarcodeSymbology.CodeEan13 : Return New BarcodeDraw(BarcodeFormat.EAN_13, False)
                Case BarcodeSymbology.CodeEan8 : Return New BarcodeDraw(BarcodeFormat.EAN_8, False)
                Case BarcodeSymbology.Code25InterleavedNC, BarcodeSymbology.Code25InterleavedC : Return New BarcodeDraw(BarcodeFormat.ITF, Symbology = BarcodeSymbology.Code25InterleavedC)
                Case BarcodeSymbology.CodePdf417 : Return New BarcodeDraw(BarcodeFormat.PDF_417, False)
                Case BarcodeSymbology.CodeQr : Return New BarcodeDraw(BarcodeFormat.QR_CODE, False)
            End Select
            ' Code11NC, Code11C, Code25StandardNC and Code25StandardC also reach this throw in
            ' this stub, whereas the Zen.Barcode factory returns a drawer for each of them.
            Throw New ArgumentException("Barcode symbology not supported: " & Symbology.ToString())
        End Function
    End Class

    Public Class BarcodeDraw
        Private ReadOnly Format As BarcodeFormat, Checksum As Boolean

        Friend Sub New(Format As BarcodeFormat, Checksum As Boolean)
            Me.Format = Format
            Me.Checksum = Checksum
        End Sub

        Public Function GetDefaultMetrics(MaxHeight As Integer) As BarcodeMetrics
            Return New BarcodeMetrics With {.MaxHeight = MaxHeight}
        End Function

        ''' <summary>A bar code one pixel a module (bars MaxHeight high for 1D codes), all times Scale, on white.</summary>
        Public Function Draw(Text As String, Metrics As BarcodeMetrics) As Image
            If Checksum Then Text &= CheckCharacter(Text)
            Dim M = New MultiFormatWriter().encode(Text, Format, 0, 0, New Dictionary(Of EncodeHintType, Object) From {{EncodeHintType.CHARACTER_SET, "UTF-8"}})
            Dim S As Integer = Metrics.Scale, OneD As Boolean = M.Height = 1
            Dim Img As New Bitmap(M.Width * S, If(OneD, Metrics.MaxHeight, M.Height) * S)
            Using G = Graphics.FromImage(Img)
                G.Clear(Color.White)
                For x As Integer = 0 To M.Width - 1
                    For y As Integer = 0 To M.Height - 1
                        If M(x, y) Then G.FillRectangle(Brushes.Black, x * S, y * S, S, If(OneD, Img.Height, S))
                    Next
                Next
            End Using
            Return Img
        End Function

        ''' <summary>Code 39: modulo 43 of the characters' values; Interleaved 2 of 5: modulo 10, weights 3 and 1 from the right.</summary>
        Private Function CheckCharacter(Text As String) As String
            If Format = BarcodeFormat.ITF Then
                Dim Sum As Integer = 0
                For i As Integer = 0 To Text.Length - 1
                    Sum += Val(Text(Text.Length - 1 - i)) * If(i Mod 2 = 0, 3, 1)
                Next
                Return CStr((10 - Sum Mod 10) Mod 10)
            End If
            Const Code39 As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ-. $/+%"
            Return Code39(Text.ToUpper().Sum(Function(c) Code39.IndexOf(c)) Mod 43)
        End Function
    End Class
End Namespace
