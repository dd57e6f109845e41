' Builds a spreadsheet that shows the layout an import expects and sends it as an .xlsx download.
' Page_Load takes the import id from the query string and, on the first request only, calls
' GenerateSample. GenerateSample reads the setup row and splits its pipe-separated column list. It
' then sends an empty table with those columns, or in admin format a workbook holding the setup
' row plus a sheet of column definitions for the import table. ReturnErrMsg ends the response, so
' no code after a call to it runs.
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class ImportSample : Inherits System.Web.UI.Page

    Dim ImportID As String = ""
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ImportID = NZStr(Request.QueryString("ImpID"), "")
        If Len(ImportID) <= 0 Then
            ReturnErrMsg("You need to specify an ImportID to download the sample format")
        End If

        If Not Page.IsPostBack Then
            ' Any nonzero AdminFormat value selects the admin layout; a missing or zero value
            ' gives the plain sample.
            If NZInt(Request.QueryString("AdminFormat"), 0) <> 0 Then
                GenerateSample(True)
            Else
                GenerateSample(False)
            End If
        End If
    End Sub

    Private Sub ReturnErrMsg(ErrMsg As String)
        Response.Clear()
        Response.Write(ErrMsg)
        Response.End()
    End Sub

    Private Sub GenerateSample(AdminFormat As Boolean)
        Dim sSQL As String
        Dim tblImportToTmpTable As String
        Dim ImportToTmpCols As String
        Dim aryImportToTmpCols() As String
        Dim ds As DataSet = Nothing
        Dim tblImport As DataTable
        Dim bImportStatus, bStatus, bStatusRemarks As Boolean
        Dim dr, drType, drNullable, drDefault, drPrimaryKey, drIndex1, drIndex2 As DataRow
        Dim i, c As Integer

        ImportToTmpCols = ""
        tblImportToTmpTable = "tblMod_TableNameTemp"
        ' The first column is named "v1|tblMainImportSetup", and the file name, parameters,
        ' status, times and result are blanked or fixed, so the sheet carries the setup definition
        ' without run details.
        sSQL = "SELECT N'Data Install:' AS [v1|tblMainImportSetup], ImportID, Module, N'' AS ImportFileName, ImportDescription, N'' AS ImportParam1, N'' AS ImportParam2, N'' AS ImportParam3, TableColDescription, ImportToTmpTable, N'' AS TmpTblImportID, PostImportEXEC_SP, SheetIdentifier, N'' AS ImportStatus, N'2000-01-01' AS StartTime, N'2000-01-01' AS EndTime, N'' AS ResultMsg, 0 AS LoginID FROM tblMainImportSetup WHERE ImportID=" & SQLQuotes(ImportID, DBType.DBStringN)
        ' The column list and table name are taken only when ExecSQLDR returns more than zero;
        ' otherwise the list stays empty and the next check ends the request.
        If ExecSQLDR(sSQL, ds, 240, False, "") > 0 Then
            ds.Tables(0).TableName = "tblMainImportSetup"
            ImportToTmpCols = NZStr(ds.Tables(0).Rows(0)("TableColDescription"), "")
            tblImportToTmpTable = NZStr(ds.Tables(0).Rows(0)("ImportToTmpTable"), "")
        End If

        If Len(ImportToTmpCols) = 0 Then ReturnErrMsg("No columns specified for import format")
        ' Example: "Code|Name|Status" splits into three column names.
        aryImportToTmpCols = Split(ImportToTmpCols, "|")
        tblImport = New DataTable

        bImportStatus = False
        bStatus = False
        bStatusRemarks = False
        ' Flags which optional status columns the list already has, compared without regard to
        ' case, so the admin columns added below don't clash with them.
        For i = LBound(aryImportToTmpCols) To UBound(aryImportToTmpCols)
            If StrComp("ImportStatus", aryImportToTmpCols(i), vbTextCompare) = 0 Then
                bImportStatus = True
            ElseIf StrComp("Status", aryImportToTmpCols(i), vbTextCompare) = 0 Then
                bStatus = True
            ElseIf StrComp("StatusRemarks", aryImportToTmpCols(i), vbTextCompare) = 0 Then
                bStatusRemarks = True
            End If
        Next

        If AdminFormat Then
            tblImport.Columns.Add("v1|" & tblImportToTmpTable)
            tblImport.Columns.Add("RowNo")
            tblImport.Columns.Add("ImportID")
            tblImport.Columns.Add("SheetName")
            tblImport.Columns.Add("ProcessDate")
            tblImport.Columns.Add("ImportRemarks")
            ' Column 6 is always a status column and column 7 a remarks column, so the definition
            ' rows can fill fixed positions. Example: with "Status" listed but not "ImportStatus",
            ' "ImportStatus" is added here and the list's own "Status" comes later.
            If Not bStatus Then
                tblImport.Columns.Add("Status")
            ElseIf Not bImportStatus Then
                tblImport.Columns.Add("ImportStatus")
            Else
                tblImport.Columns.Add("_ImportStatus")
            End If

            If Not bStatusRemarks Then
                tblImport.Columns.Add("StatusRemarks")
            Else
                tblImport.Columns.Add("_StatusRemarks")
            End If
        End If

        For i = LBound(aryImportToTmpCols) To UBound(aryImportToTmpCols)
            ' Names already present, such as a listed RowNo or ImportID in admin format, are
            ' skipped, since DataColumnCollection.Add throws on a duplicate name.
            If Not tblImport.Columns.Contains(aryImportToTmpCols(i)) Then
                tblImport.Columns.Add(aryImportToTmpCols(i))
            End If
        Next i

        ' Each definition row uses column 0 as its label and the other columns for that column's
        ' SQL type, nullable flag, default, or key and index setting; columns 1 to 7 are the fixed
        ' system columns, with RowNo as identity and clustered key, and ImportID and ProcessDate
        ' indexed.
        If AdminFormat Then
            drType = tblImport.NewRow
            drNullable = tblImport.NewRow
            drDefault = tblImport.NewRow
            drPrimaryKey = tblImport.NewRow
            drIndex1 = tblImport.NewRow
            drIndex2 = tblImport.NewRow
            drType(0) = "DataType:"
            drNullable(0) = "Nullable:"
            drDefault(0) = "Default Value:"
            drPrimaryKey(0) = "Primary Key:CLUSTERED"
            drIndex1(0) = "Index:NONCLUSTERED"
            drIndex2(0) = "Index:NONCLUSTERED"
            drType(1) = "int|IDENTITY(1,1)"
            drNullable(1) = ""
            drDefault(1) = ""
            drPrimaryKey(1) = "[RowNo] ASC"
            drIndex1(1) = "[ImportID] ASC"
            drIndex2(1) = "[ProcessDate] ASC"
            drType(2) = "int"
            drNullable(2) = ""
            drDefault(2) = ""
            drPrimaryKey(2) = ""
            drIndex1(2) = ""
            drIndex2(2) = ""
            drType(3) = "nvarchar(200)"
            drNullable(3) = ""
            drDefault(3) = ""
            drPrimaryKey(3) = ""
            drIndex1(3) = ""
            drIndex2(3) = ""
            drType(4) = "datetime"
            drNullable(4) = "Y"
            drDefault(4) = ""
            drPrimaryKey(4) = ""
            drIndex1(4) = ""
            drIndex2(4) = ""
            drType(5) = "nvarchar(max)"
            drNullable(5) = ""
            drDefault(5) = "(N'')"
            drPrimaryKey(5) = ""
            drIndex1(5) = ""
            drIndex2(5) = ""
            drType(6) = "nvarchar(200)"
            drNullable(6) = ""
            drDefault(6) = "(N'')"
            drPrimaryKey(6) = ""
            drIndex1(6) = ""
            drIndex2(6) = ""
            drType(7) = "nvarchar(max)"
            drNullable(7) = ""
            drDefault(7) = "(N'')"
            drPrimaryKey(7) = ""
            drIndex1(7) = ""
            drIndex2(7) = ""
            ' Each listed data column from position 8 on becomes a nullable nvarchar(max).
            For c = 8 To tblImport.Columns.Count - 1
                drType(c) = "nvarchar(max)"
                drNullable(c) = "Y"
                drDefault(c) = ""
                drPrimaryKey(c) = ""
                drIndex1(c) = ""
                drIndex2(c) = ""
            Next
            dr = tblImport.NewRow
            dr(0) = "!!! Instructions: 1) Review Temp Table name in cell A1 and Sheet/Tabname; 2) Review fields and modify as required (Note that Status / ImportStatus & StatusRemarks columns are optional); 3) Remove this row before use;"
            ' The definition rows come first, in this order, followed by the instruction row.
            tblImport.Rows.Add(drType)
            tblImport.Rows.Add(drNullable)
            tblImport.Rows.Add(drDefault)
            tblImport.Rows.Add(drPrimaryKey)
            tblImport.Rows.Add(drIndex1)
            tblImport.Rows.Add(drIndex2)
            tblImport.Rows.Add(dr)
            ' Mid keeps at most 31 characters, the longest sheet name Excel allows.
            tblImport.TableName = Mid(tblImportToTmpTable, 1, 31)
            ' ds already holds the setup table renamed above, so the workbook carries both tables.
            ds.Tables.Add(tblImport)
            SendXLSX(ds, "ImportFormat_" & ImportID & ".td.xlsx")
        Else
            ' The plain sample has only the listed columns and no rows.
            SendXLSX(tblImport, ImportID & "_Sample.xlsx")
        End If

    End Sub
End Class
