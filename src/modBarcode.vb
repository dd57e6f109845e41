Imports System.Drawing.Imaging
Imports System.Drawing

Public Module modBarcode
    Public Enum BarcodeSymbology
        Unknown = 0
        Code39NC      ' Code39NC symbology, Standard normal mode
        Code39C     ' Code39C symbology, Standard compact mode
        Code93
        Code128     ' Code128 symbology, (automatically moves between character sets A,B & C)
        Code11NC      ' Code11 symbology, normal mode
        Code11C     ' Code11 symbology, compact mode 
        CodeEan13       ' CodeEan13 symbology (equivalent to normal UPC code)
        CodeEan8        ' CodeEan8 symbology - short version, only 8 characters 
        Code25StandardNC      ' Code2of5Standard symbology, normal mode. 
        Code25StandardC     ' Code2of5Standard symbology, compact mode
        Code25InterleavedNC   ' Code2of5Interleaved symbology, normal mode
        Code25InterleavedC  ' Code2of5Interleaved symbology, compact mode
        CodePdf417         ' Macro pdf417, with all optional settings
        CodeQr
    End Enum

    Public Function GetBarcode(ByVal Data As String, ByVal S As BarcodeSymbology, Optional ByVal MaxHeight As Integer = 60, Optional ByVal Scale As Integer = 1) As Image
        If MaxHeight < 10 Then
            MaxHeight = 60
        End If
        If Scale < 1 Then
            Scale = 1
        End If

        'Create Barcode Image
        'Instantiate a BarcodeDraw object for the requested symbology
        Dim DrawBarcode As Zen.Barcode.BarcodeDraw = Zen.Barcode.BarcodeDrawFactory.GetSymbology(S)

        ' Obtain a standard metrics instance for the specified barcode symbology and height
        ' NOTE: this can also be instantiated as SymbologyMetrics<>, if you wanted to force the height and width of each
        ' element and did not want to auto-calculate the width of the barcode based on Text.Length
        Dim metrics As Zen.Barcode.BarcodeMetrics = DrawBarcode.GetDefaultMetrics(MaxHeight)

        ' Apply the requested scale factor (1 = standard)
        metrics.Scale = Scale

        Return DrawBarcode.Draw(Data, metrics)
    End Function

    Public Function GetImage2PNG_Base64(ByVal Img As Image) As String
        Using MS As New System.IO.MemoryStream()
            Img.Save(MS, ImageFormat.Png)
            Return Convert.ToBase64String(MS.ToArray)
        End Using
    End Function
    Public Function GetImage2PNG_Byte(ByVal Img As Image) As Byte()
        Using MS As New System.IO.MemoryStream()
            Img.Save(MS, ImageFormat.Png)
            Return MS.ToArray
        End Using
    End Function
    Public Function GetImage2JPG_Byte(ByVal Img As Image) As Byte()
        Using MS As New System.IO.MemoryStream()
            Img.Save(MS, ImageFormat.Jpeg)
            Return MS.ToArray
        End Using
    End Function

End Module
