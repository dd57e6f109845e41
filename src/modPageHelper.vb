' Page helpers that forward to shared routines or convert values into text for SQL, JavaScript or
' display. The NZ_ and SQLQuotes_ functions each pass their arguments to a matching routine, with
' a fixed DBType for the SQLQuotes ones. Both JavaScript encoders share one private escaper and
' differ only in whether surrounding double quotes are added. TryFormat turns formatting errors
' into an empty string. No state is shared, so calls may come in any order.
Option Strict On
Option Explicit On

Imports System
Imports System.Text

Public Module modPageHelper

    ''' <summary>
    ''' Each NZ_ function passes Value and DefaultValue unchanged to its NZ counterpart. Any
    ''' handling of empty or null input happens there.
    ''' </summary>
    Public Function NZ_Date(ByVal Value As Object, ByVal DefaultValue As Date) As Date
        NZ_Date = NZDate(Value, DefaultValue)
    End Function
    Public Function NZ_Str(ByVal Value As Object, Optional ByVal DefaultValue As String = "") As String
        NZ_Str = NZStr(Value, DefaultValue)
    End Function
    Public Function NZ_Bool(ByVal Value As Object, Optional ByVal DefaultValue As Boolean = False) As Boolean
        NZ_Bool = NZBool(Value, DefaultValue)
    End Function
    Public Function NZ_Byte(ByVal Value As Object, Optional ByVal DefaultValue As Byte = 0) As Byte
        NZ_Byte = NZByte(Value, DefaultValue)
    End Function
    Public Function NZ_Dbl(ByVal Value As Object, Optional ByVal DefaultValue As Double = 0) As Double
        NZ_Dbl = NZDbl(Value, DefaultValue)
    End Function
    Public Function NZ_Dec(ByVal Value As Object, Optional ByVal DefaultValue As Decimal = 0) As Decimal
        NZ_Dec = NZDec(Value, DefaultValue)
    End Function
    Public Function NZ_Int(ByVal Value As Object, Optional ByVal DefaultValue As Integer = 0) As Integer
        NZ_Int = NZInt(Value, DefaultValue)
    End Function
    Public Function NZ_Sng(ByVal Value As Object, Optional ByVal DefaultValue As Single = 0) As Single
        NZ_Sng = NZSng(Value, DefaultValue)
    End Function

    ''' <summary>
    ''' Each SQLQuotes_ wrapper fixes only the DBType, so all quoting rules stay in SQLQuotes.
    ''' </summary>
    Public Function SQLQuotes_DBString(ByVal Data As Object) As String
        Return SQLQuotes(Data, DBType.DBString)
    End Function
    Public Function SQLQuotes_DBStringN(ByVal Data As Object) As String
        Return SQLQuotes(Data, DBType.DBStringN)
    End Function
    Public Function SQLQuotes_DBDate(ByVal Data As Object) As String
        Return SQLQuotes(Data, DBType.DBDate)
    End Function
    Public Function SQLQuotes_DBDateTime(ByVal Data As Object) As String
        Return SQLQuotes(Data, DBType.DBDateTime)
    End Function
    Public Function SQLQuotes_DBShortDateTime(ByVal Data As Object) As String
        Return SQLQuotes(Data, DBType.DBShortDateTime)
    End Function
    Public Function SQLQuotes_DBNumeric(ByVal Data As Object) As String
        Return SQLQuotes(Data, DBType.DBNumeric)
    End Function
    Public Function EncodeJsString(ByVal s As String) As String
        Return _EncodeJsString(s, True)
    End Function
    Public Function EncodeJsStringNoOuterQuote(ByVal s As String) As String
        Return _EncodeJsString(s, False)
    End Function
    Private Function _EncodeJsString(ByVal s As String, ByVal IncludeOuterQuotes As Boolean) As String

        Dim sb As StringBuilder = New StringBuilder()
        If (IncludeOuterQuotes) Then
            sb.Append("""")
        End If
         
        For Each c As Char In s
            Select Case (c)

                Case ControlChars.Quote
                    sb.Append("\""")
                    Exit Select
                Case "\"c
                    sb.Append("\\")
                    Exit Select
                Case ControlChars.Back
                    sb.Append("\b")
                    Exit Select
                Case ControlChars.FormFeed
                    sb.Append("\f")
                    Exit Select
                Case ControlChars.Lf
                    sb.Append("\n")
                    Exit Select
                Case ControlChars.Cr
                    sb.Append("\r")
                    Exit Select
                Case ControlChars.Tab
                    sb.Append("\t")
                    Exit Select
                ' Single quotes are escaped too, so the result can also go inside a single-quoted
                ' JavaScript literal.
                Case "'"c
                    sb.Append("\'")
                    Exit Select
                Case Else
                    Dim i As Integer = Convert.ToInt32(c)
                    If ((i < 32) OrElse (i > 127)) Then
                        sb.AppendFormat("\u{0:X04}", i)
                    Else
                        sb.Append(c)
                    End If
                    Exit Select
            End Select
        Next
         
        If (IncludeOuterQuotes) Then
            sb.Append("""")
        End If
         
        Return (sb.ToString())
         
    End Function

    Public Function TryFormat(ByVal Obj As Object, ByVal FormatStr As String) As String
        'Try if we can Format String with FormatStr, otherwise return ""
        On Error GoTo L0

        ' A DBNull Obj skips this assignment, so the function returns Nothing rather than the
        ' empty string.
        If Not IsDBNull(Obj) Then TryFormat = Format(Obj, FormatStr)
        ' Stops a successful result from falling through to L0 and being replaced with the empty
        ' string.
        Exit Function
L0:
        TryFormat = ""
    End Function

End Module
