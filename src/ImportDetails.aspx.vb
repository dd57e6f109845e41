' Shows the rows loaded by one data import, found by a run id or an import id from the query
' string, and can export them to an Excel workbook. Page_Load reads both ids on every request, and
' the event handlers then call LoadData or ExportData. Both repeat the same lookup: one settings
' row gives the import table name and a result message whose last part lists the imported ids. The
' paging buttons and the filter list pass a Paging option, so DGPaging2 rebuilds the grid, the
' paging controls or both.
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PetersDateCon.Data.DGPaging2
Imports iKnowledgeBase

Public Class ImportDetails : Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set again on every request by Page_Load, so the handlers that run after it can rely on it; a
    ''' run id above zero takes precedence over this value.
    ''' </summary>
    Dim ImportID As String = ""
    Dim ImportRunID As Integer = 0

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ImportID = NZStr(Request.QueryString("ImpID"), "")
        ImportRunID = NZInt(Request.QueryString("ImpRunID"), 0)
        ' At least one of the two ids is needed; otherwise only the message is written and
        ' Response.End stops the page, so neither LoadData nor any handler runs.
        If ImportRunID <= 0 AndAlso Len(ImportID) <= 0 Then
            Response.Clear()
            Response.Write("There are no details for this import.")
            Response.End()
        End If

        If Not Page.IsPostBack Then
            LoadData()
        End If
    End Sub

    Private Sub LoadData(Optional ByVal PagingOpt As Paging = Paging.RegenPagingAndGrid)
        Dim sSQL As String = String.Empty
        Dim dt As DataTable = Nothing
        Dim sValue As String
        Dim bSafeSQL As Boolean
        Dim Rs As DGPaging2 = Nothing

        ' With a run id the row comes from the import history, which also carries the ImportID;
        ' otherwise the setup row for the import id is read, and that query has no ImportID
        ' column.
        If ImportRunID > 0 Then
            sSQL = "SELECT TOP 1 ImportID,ImportDescription,ImportToTmpTable,TmpTblImportID,PostImportEXEC_SP,ResultMsg FROM tblMainImportHistory WHERE ImportRunID=" & ImportRunID
        Else
            sSQL = "SELECT TOP 1 ImportDescription,ImportToTmpTable,TmpTblImportID,PostImportEXEC_SP,ResultMsg FROM tblMainImportSetup WHERE ImportID=" & SQLQuotes(ImportID, DBType.DBStringN)
        End If

        ExecSQLDR(sSQL, dt, 240, False, "")

        If dt Is Nothing Then
            Exit Sub
        End If

        lblImportTitle.Text = "Import Details for " & NZStr(dt.Rows(0)("ImportDescription"), "")
        sValue = NZStr(dt.Rows(0)("ResultMsg"), "")
        If Len(sValue) <= 0 Then
            Exit Sub

        End If

        'Get Imported id
        sValue = Trim(Mid(sValue, InStrRev(sValue, "|") + 1))
        If Len(sValue) <= 0 Then Exit Sub

        ' The id list is the text after the last "|" in ResultMsg, or the whole message when there
        ' is no "|", and it must be wrapped in parentheses. Example: "Done | (12, 15)" gives "(12,
        ' 15)"; the inner text without commas and spaces is "1215", all digits, so the filter
        ' becomes "ImportID IN (12, 15)". Any other character ends the load and leaves the grid as
        ' it was.
        If Not (Left(sValue, 1) = "(" And Right(sValue, 1) = ")") Then Exit Sub
        bSafeSQL = Replace(Replace(Mid(sValue, 2, Len(sValue) - 2), ",", ""), " ", "").All(Function(c As Char) Char.IsNumber(c))
        If Not bSafeSQL Then
            Exit Sub
        End If

        ' DGPaging2 is given the grid, the paging panel and the error label, and builds its query
        ' from the parts set below; RowNo is both key and sort order.
        Rs = New DGPaging2(dgImport, pnlPaging, lblError)
        Rs.strFields = "*"
        Rs.strFrom = NZStr(dt.Rows(0)("ImportToTmpTable"), "")
        Rs.strWhere = "ImportID IN " & sValue
        ' "ERR" keeps rows whose ImportRemarks does not start with IMPORTED, "OK" keeps those that
        ' do, and any other value adds no filter.
        Select Case UCase(rblShow.SelectedValue)
            Case "ERR" : Rs.strWhere += " AND NOT ImportRemarks LIKE 'IMPORTED%'"
            Case "OK" : Rs.strWhere += " AND ImportRemarks LIKE 'IMPORTED%'"
        End Select
        Rs.strKeyField = "RowNo"
        Rs.strOrderBy = "RowNo"
        Rs.GenGrid(PagingOpt, False, -1)

        ' A visible error label after GenGrid is taken to mean no rows matched, and its text is
        ' replaced with a message suited to the chosen filter.
        If lblError.Visible Then
            Select Case UCase(rblShow.SelectedValue)
                Case "ERR" : lblError.Text = "Great! No error records found - select 'Successful Import only' to view imported rows.<br />"
                Case "OK" : lblError.Text = "No success records found - select 'Import Errors only' to view import rows with errors.<br />"
                Case Else : lblError.Text = "No records found - there were no imported rows, please try again and check with support if this occurs again.<br />"
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Repeats LoadData's lookup and filters, but asks DGPaging2 for the unpaged query and sends
    ''' every matching row as an .xlsx file.
    ''' </summary>
    Private Sub ExportData()
        Dim sSQL As String = String.Empty
        Dim dt As DataTable = Nothing
        Dim sValue As String
        Dim bSafeSQL As Boolean
        Dim Rs As DGPaging2 = Nothing

        If ImportRunID > 0 Then
            sSQL = "SELECT TOP 1 ImportID,ImportDescription,ImportToTmpTable,TmpTblImportID,PostImportEXEC_SP,ResultMsg FROM tblMainImportHistory WHERE ImportRunID=" & ImportRunID
        Else
            sSQL = "SELECT TOP 1 ImportDescription,ImportToTmpTable,TmpTblImportID,PostImportEXEC_SP,ResultMsg FROM tblMainImportSetup WHERE ImportID=" & SQLQuotes(ImportID, DBType.DBStringN)
        End If

        ExecSQLDR(sSQL, dt, 240, False, "")

        If dt Is Nothing Then
            Exit Sub
        End If

        Dim sFilename As String = ""
        ' Example: a history row with ImportID "CUST" and run id 57 gives
        ' "CUST_57_ImportDetails.xlsx"; with only an import id the name is
        ' "CUST_ImportDetails.xlsx".
        If ImportRunID > 0 Then
            sFilename = NZStr(dt.Rows(0)("ImportID"), "") & "_" & ImportRunID & "_ImportDetails.xlsx"
        Else
            sFilename = ImportID & "_ImportDetails.xlsx"
        End If

        lblImportTitle.Text = "Import Details for " & NZStr(dt.Rows(0)("ImportDescription"), "")
        sValue = NZStr(dt.Rows(0)("ResultMsg"), "")
        If Len(sValue) <= 0 Then
            Exit Sub

        End If

        'Get Imported id
        sValue = Trim(Mid(sValue, InStrRev(sValue, "|") + 1))
        If Len(sValue) <= 0 Then Exit Sub

        If Not (Left(sValue, 1) = "(" And Right(sValue, 1) = ")") Then Exit Sub
        bSafeSQL = Replace(Replace(Mid(sValue, 2, Len(sValue) - 2), ",", ""), " ", "").All(Function(c As Char) Char.IsNumber(c))
        If Not bSafeSQL Then
            Exit Sub
        End If

        Rs = New DGPaging2(dgImport, pnlPaging, lblError)
        Rs.strFields = "*"
        Rs.strFrom = NZStr(dt.Rows(0)("ImportToTmpTable"), "")
        Rs.strWhere = "ImportID IN " & sValue
        Select Case UCase(rblShow.SelectedValue)
            Case "ERR" : Rs.strWhere += " AND NOT ImportRemarks LIKE 'IMPORTED%'"
            Case "OK" : Rs.strWhere += " AND ImportRemarks LIKE 'IMPORTED%'"
        End Select
        Rs.strKeyField = "RowNo"
        Rs.strOrderBy = "RowNo"
        sSQL = Rs.GetAllDataSQL()

        ' The settings table is dropped so that dt holds only the rows of the full query when it
        ' reaches SendXLSX.
        dt = Nothing
        ExecSQLDR(sSQL, dt, 0, False, "")

        SendXLSX(dt, sFilename)

    End Sub

    Private Sub FirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        LoadData(Paging.GotoFirstPage)
    End Sub

    Private Sub PrevPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrevPage.Click
        LoadData(Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextPage.Click
        LoadData(Paging.GotoNextPage)
    End Sub
    Private Sub LastPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LastPage.Click
        LoadData(Paging.GotoLastPage)
    End Sub

    ''' <summary>
    ''' Only the grid is rebuilt, and the paging controls stay as they are.
    ''' </summary>
    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        LoadData(Paging.RegenGridOnly)
    End Sub

    Protected Sub lnkExport_Click(sender As Object, e As EventArgs) Handles lnkExport.Click
        ExportData()
    End Sub

    ''' <summary>
    ''' A new filter changes how many rows match, so the paging controls are regenerated along with
    ''' the grid.
    ''' </summary>
    Protected Sub rblShow_SelectedIndexChanged(sender As Object, e As EventArgs) Handles rblShow.SelectedIndexChanged
        LoadData(Paging.RegenPagingAndGrid)
    End Sub
End Class
