' Stand-in for Crystal Reports for .NET (CrystalDecisions.Shared, .CrystalReports.Engine, .ReportAppServer, .Web): a renderer.
' A report file is plain text: "Title: …", one "Parameter: name|kind|prompt" line per parameter (kind: String, Number,
' Currency, Boolean, Date, DateTime or Time), then "Query:" and the SQL to the end of the file, where {?name} stands for a
' parameter's value. Lines starting with ";" are comments. The query runs on SQL Server with the logon the caller applies;
' the exports write its rows and the parameter values as HTML, PDF, CSV or XML (HTML also for the Excel and Word formats).
Imports System.Data.SqlClient
Imports System.Xml.Linq
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.[Shared]
    Public Enum ParameterValueKind
        NumberParameter
        CurrencyParameter
        BooleanParameter
        DateParameter
        StringParameter
        DateTimeParameter
        TimeParameter
    End Enum

    Public Enum ExportFormatType
        NoFormat
        CrystalReport
        RichText
        WordForWindows
        Excel
        PortableDocFormat
        HTML32
        HTML40
        ExcelRecord
        CharacterSeparatedValues
        Xml
    End Enum

    Public Class ParameterValue
    End Class

    Public Class ParameterDiscreteValue
        Inherits ParameterValue
        Public Property Value As Object
    End Class

    Public Class ParameterValues
        Inherits List(Of ParameterValue)
    End Class

    Public Class ParameterField
        Public Property Name As String
        Public Property ParameterValueType As ParameterValueKind
        Public Property PromptText As String
        Public ReadOnly Property CurrentValues As New ParameterValues
    End Class

    Public Class ParameterFields
        Inherits List(Of ParameterField)
    End Class

    Public Class ConnectionInfo
        Public Property ServerName As String = ""
        Public Property DatabaseName As String = ""
        Public Property UserID As String = ""
        Public Property Password As String = ""
        Public Property IntegratedSecurity As Boolean
    End Class

    Public Class TableLogOnInfo
        Public Property ConnectionInfo As New ConnectionInfo
    End Class

    Public Class TableLogOnInfos
        Inherits List(Of TableLogOnInfo)
    End Class

    Public Interface IConnectionInfo
        Sub SetConnection(ByVal Server As String, ByVal Database As String, ByVal IntegratedSecurity As Boolean)
        Sub SetLogon(ByVal User As String, ByVal Password As String)
    End Interface
End Namespace

Namespace CrystalDecisions.CrystalReports.Engine
    Public Class ReportDocument
        Inherits ComponentModel.Component
        Public ReadOnly Property ParameterFields As New ParameterFields
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property DataSourceConnections As New List(Of IConnectionInfo)
        ''' <summary>
        ''' Load never fills this list, so it always stays empty; in Crystal Reports it holds the
        ''' report's subreports.
        ''' </summary>
        Public ReadOnly Property Subreports As New List(Of ReportDocument)
        Public ReadOnly Property ReportClientDocument As New ReportAppServer.ClientDoc.ISCDReportClientDocument
        Friend Logon As New ConnectionInfo
        Private Title, Query As String

        Public Sub Load(ByVal Filename As String)
            Dim Text As String = IO.File.ReadAllText(Filename.Replace("\"c, IO.Path.DirectorySeparatorChar))
            Text = Regex.Replace(Text, "^;.*$", "", RegexOptions.Multiline)
            Dim m As Match = Regex.Match(Text, "^Query:(.*)", RegexOptions.Multiline Or RegexOptions.Singleline)
            If Not m.Success Then Throw New Exception("Load report failed: no query in " & Filename)
            Query = m.Groups(1).Value.Trim()
            Title = Regex.Match(Text, "^Title:[ \t]*([^\r\n]*)", RegexOptions.Multiline).Groups(1).Value.Trim()
            For Each p As Match In Regex.Matches(Text.Substring(0, m.Index), "^Parameter:([^|\r\n]+)\|([^|\r\n]+)\|([^\r\n]*)", RegexOptions.Multiline)
                ParameterFields.Add(New ParameterField With {.Name = p.Groups(1).Value.Trim(), .PromptText = p.Groups(3).Value.Trim(),
                    .ParameterValueType = [Enum].Parse(GetType(ParameterValueKind), p.Groups(2).Value.Trim() & "Parameter", True)})
            Next
            ' Each Load adds exactly one table and one data source connection, whatever the query
            ' reads, and both write the same Logon; Crystal Reports lists one per table the report
            ' uses.
            Database.Tables.Add(New Table With {.Report = Me})
            DataSourceConnections.Add(New DataSourceConnection With {.Report = Me})
        End Sub

        ''' <summary>
        ''' SubreportName is ignored, so the value always goes to the main report's parameter;
        ''' Crystal Reports sets it in the named subreport instead.
        ''' </summary>
        Public Sub SetParameterValue(ByVal Name As String, ByVal Value As Object, Optional ByVal SubreportName As String = "")
            Dim f = ParameterFields.FirstOrDefault(Function(x) String.Equals(x.Name, Name, StringComparison.OrdinalIgnoreCase))
            If f Is Nothing Then Throw New Exception("Invalid parameter field name: " & Name)
            f.CurrentValues.Clear()
            f.CurrentValues.Add(New ParameterDiscreteValue With {.Value = Value})
        End Sub

        ' The query needs no check beyond running it.
        Public Sub VerifyDatabase()
        End Sub

        ''' <summary>
        ''' Only the table list is cleared: the query, parameter values and logon remain, so exports
        ''' still run after Close, whereas Crystal Reports closes the loaded report and frees it
        ''' here.
        ''' </summary>
        Public Sub Close()
            Database.Tables.Clear()
        End Sub

        Private Function Values() As IEnumerable(Of Object)
            Return ParameterFields.Select(Function(f) If(f.CurrentValues.Count > 0, CType(f.CurrentValues(0), ParameterDiscreteValue).Value, Nothing))
        End Function

        Private Function Run() As DataTable
            If ParameterFields.Any(Function(f) f.CurrentValues.Count = 0) Then Throw New Exception("Missing parameter values.")
            If Logon.ServerName = "" Then Throw New Exception("Logon failed.")
            Dim SQL As String = Query
            For i As Integer = 0 To ParameterFields.Count - 1
                SQL = Replace(SQL, "{?" & ParameterFields(i).Name & "}", "@p" & i, , , CompareMethod.Text)
            Next
            Using cn As New SqlConnection("Data Source=" & Logon.ServerName & ";Initial Catalog=" & Logon.DatabaseName & ";" &
                    If(Logon.IntegratedSecurity, "Integrated Security=SSPI", "User ID=" & Logon.UserID & ";Password=" & Logon.Password)),
                  cmd As New SqlCommand(SQL, cn)
                Dim i As Integer = 0
                For Each v In Values()
                    cmd.Parameters.AddWithValue("@p" & i, If(v, DBNull.Value)) : i += 1
                Next
                Dim dt As New DataTable
                cn.Open()
                dt.Load(cmd.ExecuteReader())
                Return dt
            End Using
        End Function

        Private Function ParamLines() As IEnumerable(Of String)
            Return ParameterFields.Zip(Values(), Function(f, v) String.Format("{0}: {1}", f.Name, v))
        End Function

        ' The report as an HTML fragment: title, parameter values, a table of the rows.
        Friend Function HtmlBody() As String
            Dim dt = Run(), E = Function(o As Object) HttpUtility.HtmlEncode("" & o)
            Return "<h2>" & E(Title) & "</h2><p>" & String.Join("<br>", ParamLines().Select(E)) & "</p><table border=""1""><tr>" &
                String.Concat(dt.Columns.Cast(Of DataColumn).Select(Function(c) "<th>" & E(c.ColumnName) & "</th>")) & "</tr>" &
                String.Concat(dt.Rows.Cast(Of DataRow).Select(Function(r) "<tr>" & String.Concat(r.ItemArray.Select(Function(v) "<td>" & E(v) & "</td>")) & "</tr>")) & "</table>"
        End Function

        Private Function Export(ByVal Format As ExportFormatType, ByRef Ext As String, ByRef Mime As String) As Byte()
            Select Case Format
                Case ExportFormatType.PortableDocFormat
                    Ext = "pdf" : Mime = "application/pdf"
                    Dim dt = Run()
                    Return PdfText.Make({Title}.Concat(ParamLines()).Concat({"", String.Join(" | ", dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))}).Concat(
                        dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" | ", r.ItemArray))))
                Case ExportFormatType.CharacterSeparatedValues
                    Ext = "csv" : Mime = "text/csv"
                    Dim dt = Run(), Q = Function(o As Object) If(Regex.IsMatch("" & o, "[,""\r\n]"), """" & Replace("" & o, """", """""") & """", "" & o)
                    Return Text.Encoding.UTF8.GetBytes(String.Join(vbCrLf, {String.Join(",", dt.Columns.Cast(Of DataColumn).Select(Function(c) Q(c.ColumnName)))}.Concat(
                        dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(",", r.ItemArray.Select(Q))))) & vbCrLf)
                Case ExportFormatType.Xml
                    Ext = "xml" : Mime = "text/xml"
                    Dim dt = Run()
                    Return Text.Encoding.UTF8.GetBytes(New XElement("Report", New XAttribute("Title", Title),
                        New XElement("Parameters", ParameterFields.Zip(Values(), Function(f, v) New XElement("Parameter", New XAttribute("Name", f.Name), "" & v))),
                        New XElement("Rows", dt.Rows.Cast(Of DataRow).Select(Function(r) New XElement("Row",
                            dt.Columns.Cast(Of DataColumn).Select(Function(c) New XElement(System.Xml.XmlConvert.EncodeLocalName(c.ColumnName), "" & r(c))))))).ToString())
                Case Else
                    Ext = If(Format = ExportFormatType.Excel OrElse Format = ExportFormatType.ExcelRecord, "xls", If(Format = ExportFormatType.WordForWindows, "doc", "htm"))
                    Mime = If(Ext = "xls", "application/vnd.ms-excel", If(Ext = "doc", "application/msword", "text/html"))
                    Return Text.Encoding.UTF8.GetBytes("<html><head><meta charset=""utf-8""><title>" & HttpUtility.HtmlEncode(Title) & "</title></head><body>" & HtmlBody() & "</body></html>")
            End Select
        End Function

        Public Sub ExportToDisk(ByVal Format As ExportFormatType, ByVal Filename As String)
            IO.File.WriteAllBytes(Filename.Replace("\"c, IO.Path.DirectorySeparatorChar), Export(Format, "", ""))
        End Sub

        Public Sub ExportToHttpResponse(ByVal Format As ExportFormatType, ByVal Response As HttpResponse, ByVal AsAttachment As Boolean, ByVal AttachmentName As String)
            Dim Ext As String = "", Mime As String = "", Data() As Byte = Export(Format, Ext, Mime)
            Response.Clear()
            Response.ContentType = Mime
            Response.AddHeader("Content-Disposition", If(AsAttachment, "attachment", "inline") & "; filename=" & If(Len(AttachmentName) > 0, AttachmentName, "Report") & "." & Ext)
            Response.BinaryWrite(Data)
            Response.End()
        End Sub
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New List(Of Table)
    End Class

    ' The report's query, which takes its logon from ApplyLogOnInfo.
    Public Class Table
        Friend Report As ReportDocument
        Public ReadOnly Property LogOnInfo As TableLogOnInfo
            Get
                Return New TableLogOnInfo With {.ConnectionInfo = Report.Logon}
            End Get
        End Property
        Public Sub ApplyLogOnInfo(ByVal Info As TableLogOnInfo)
            Report.Logon = Info.ConnectionInfo
        End Sub
    End Class

    Friend Class DataSourceConnection
        Implements IConnectionInfo
        Friend Report As ReportDocument
        Public Sub SetConnection(ByVal Server As String, ByVal Database As String, ByVal IntegratedSecurity As Boolean) Implements IConnectionInfo.SetConnection
            Report.Logon.ServerName = Server : Report.Logon.DatabaseName = Database : Report.Logon.IntegratedSecurity = IntegratedSecurity
        End Sub
        Public Sub SetLogon(ByVal User As String, ByVal Password As String) Implements IConnectionInfo.SetLogon
            Report.Logon.UserID = User : Report.Logon.Password = Password
        End Sub
    End Class
End Namespace

' The in-process report client (RAS) types the code declares; a plain-text report has no RAS tables.
Namespace CrystalDecisions.ReportAppServer.DataDefModel
    Public Enum CrConnectionInfoKindEnum
        crConnectionInfoKindCRQE = 5
    End Enum

    Public Class PropertyBag
        Inherits Dictionary(Of String, Object)
        Public ReadOnly Property PropertyIDs As ICollection(Of String)
            Get
                Return Keys
            End Get
        End Property
    End Class

    Public Class ConnectionInfo
        Public Property Attributes As New PropertyBag
        Public Property Kind As CrConnectionInfoKindEnum
        Public Property UserName As String
        Public Property Password As String
    End Class

    Public Class Table
        Public Property ConnectionInfo As New ConnectionInfo
        Public Property Name As String
        Public Property QualifiedName As String
        Public Property ClassName As String = "CrystalReports.Table"
    End Class

    Public Class Procedure
        Inherits Table
    End Class

    Public Class CommandTable
        Inherits Table
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New List(Of Table)
    End Class
End Namespace

Namespace CrystalDecisions.ReportAppServer.ClientDoc
    Public Class DatabaseController
        Public ReadOnly Property Database As New DataDefModel.Database
    End Class

    Public Class ISCDReportClientDocument
        Public ReadOnly Property DatabaseController As New DatabaseController
    End Class
End Namespace

Namespace CrystalDecisions.Web
    Public Class ErrorEventArgs
        Inherits EventArgs
        Public Property ErrorMessage As String
    End Class

    ' Renders its ReportDocument as an HTML table; with EnableParameterPrompt, a parameter without a value gets an input
    ' (named as the parameter, without "@") that posts the page back.
    Public Class CrystalReportViewer
        Inherits WebControl
        Public Event [Error](ByVal source As Object, ByVal e As ErrorEventArgs)
        Public Property ReportSource As Object
        ''' <summary>
        ''' Render never reads this collection, so logons added here do not reach the report; the
        ''' Crystal Reports viewer applies them to the report's tables.
        ''' </summary>
        Public ReadOnly Property LogOnInfo As New TableLogOnInfos
        Public Property EnableParameterPrompt As Boolean = True
        ''' <summary>
        ''' This flag and the five below are stored but never read, since Render draws no toolbar,
        ''' status bar or drill-down; the Crystal Reports viewer uses them to show those parts and
        ''' to keep parameter values on refresh.
        ''' </summary>
        Public Property HasZoomFactorList As Boolean
        Public Property EnableDrillDown As Boolean
        Public Property HasToggleParameterPanelButton As Boolean
        Public Property DisplayStatusbar As Boolean
        Public Property HasRefreshButton As Boolean
        Public Property ReuseParameterValuesOnRefresh As Boolean

        Public ReadOnly Property ParameterFieldInfo As ParameterFields
            Get
                Dim r = TryCast(ReportSource, CrystalReports.Engine.ReportDocument)
                Return If(r Is Nothing, Nothing, r.ParameterFields)
            End Get
        End Property

        ' The report runs afresh at each rendering.
        Public Sub RefreshReport()
        End Sub

        Protected Overrides Sub Render(ByVal w As HtmlTextWriter)
            Dim r = TryCast(ReportSource, CrystalReports.Engine.ReportDocument)
            If r Is Nothing Then Return
            w.Write("<div id=""" & ClientID & """>")
            Dim Missing = r.ParameterFields.Where(Function(f) f.CurrentValues.Count = 0).ToList()
            If EnableParameterPrompt AndAlso Missing.Count > 0 Then
                For Each f In Missing
                    Dim n As String = HttpUtility.HtmlAttributeEncode(f.Name.TrimStart("@"c))
                    w.Write("<label>" & HttpUtility.HtmlEncode(f.PromptText) & " <input name=""" & n & """></label>" &
                        If(f.ParameterValueType = ParameterValueKind.DateParameter OrElse f.ParameterValueType = ParameterValueKind.DateTimeParameter, "<input type=""hidden"" name=""" & n & "_DT"" value=""dt"">", "") & "<br>")
                Next
                w.Write("<input type=""submit"" value=""View report"">")
            Else
                Try
                    w.Write(r.HtmlBody())
                Catch ex As Exception
                    RaiseEvent [Error](Me, New ErrorEventArgs With {.ErrorMessage = ex.Message})
                    w.Write("<span class=""crError"">" & HttpUtility.HtmlEncode(ex.Message) & "</span>")
                End Try
            End If
            w.Write("</div>")
        End Sub
    End Class
End Namespace
