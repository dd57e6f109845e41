' Stand-in for GenericParsing's GenericParserAdapter: reads a delimited text file into a DataTable, handing the
' parsing on to Microsoft.VisualBasic.FileIO.TextFieldParser.
Imports Microsoft.VisualBasic.FileIO

Namespace GenericParsing
    Public Class GenericParserAdapter
        Implements IDisposable
        Private ReadOnly _Path As String, _Encoding As Text.Encoding
        Public Property ColumnDelimiter As Char = ","c
        Public Property FirstRowHasHeader As Boolean
        Public Property MaxBufferSize As Integer = 4096
        Public Property MaxRows As Integer
        Public Property TextQualifier As Char = """"c

        Public Sub New(ByVal FileName As String, ByVal Encoding As Text.Encoding)
            _Path = FileName
            _Encoding = Encoding
        End Sub

        ' Columns are named from the header row, or Column1, Column2, … as the rows need them; blank lines are skipped;
        ' at most MaxRows rows (0 = all); a field longer than MaxBufferSize fails as in the library.
        Public Function GetDataTable() As DataTable
            Dim T As New DataTable
            Dim Header As Boolean = FirstRowHasHeader
            Using P As New TextFieldParser(_Path, _Encoding)
                P.SetDelimiters(ColumnDelimiter)
                P.HasFieldsEnclosedInQuotes = (TextQualifier = """"c)
                P.TrimWhiteSpace = False
                Do While Not P.EndOfData AndAlso (MaxRows <= 0 OrElse T.Rows.Count < MaxRows)
                    Dim F As String() = P.ReadFields()
                    If F.Any(Function(x) x.Length > MaxBufferSize) Then Throw New InvalidOperationException("A field of line " & P.LineNumber & " is longer than MaxBufferSize.")
                    If Header Then
                        For Each n As String In F : T.Columns.Add(n) : Next
                        Header = False
                    Else
                        Do While T.Columns.Count < F.Length : T.Columns.Add("Column" & (T.Columns.Count + 1)) : Loop
                        T.Rows.Add(F)
                    End If
                Loop
            End Using
            Return T
        End Function

        ' The library's parser holds its file open until disposed; GetDataTable here has closed it already.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
