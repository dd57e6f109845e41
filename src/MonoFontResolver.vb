''' <summary>
''' Fonts for PDFsharp 1.50 (GDI build) under Mono, where it cannot read a font's bytes through GDI: fontconfig's fc-match names
''' the TrueType file for a family and style (Arial becomes e.g. DejaVu Sans); a style the file lacks is simulated.
''' </summary>
Public Class MonoFontResolver
    Implements PdfSharp.Fonts.IFontResolver

    Public Shared Sub Install()
        If Type.GetType("Mono.Runtime") IsNot Nothing Then PdfSharp.Fonts.GlobalFontSettings.FontResolver = New MonoFontResolver
    End Sub

    Public Function ResolveTypeface(FamilyName As String, IsBold As Boolean, IsItalic As Boolean) As PdfSharp.Fonts.FontResolverInfo Implements PdfSharp.Fonts.IFontResolver.ResolveTypeface
        Dim Pattern As String = FamilyName.Replace("\", "\\").Replace("-", "\-").Replace(":", "\:").Replace("""", "") & ":fontformat=TrueType" & If(IsBold, ":bold", "") & If(IsItalic, ":italic", "")
        Using P As Process = Process.Start(New ProcessStartInfo("fc-match", "-f ""%{file}|%{weight}|%{slant}"" """ & Pattern & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim R() As String = P.StandardOutput.ReadToEnd().Split("|"c)
            Return New PdfSharp.Fonts.FontResolverInfo(R(0), IsBold And CInt(R(1)) < 200, IsItalic And CInt(R(2)) = 0)
        End Using
    End Function

    Public Function GetFont(FaceName As String) As Byte() Implements PdfSharp.Fonts.IFontResolver.GetFont
        Return IO.File.ReadAllBytes(FaceName)
    End Function
End Class
