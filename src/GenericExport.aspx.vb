Option Explicit On
Imports IGWebAppSecure

Public Class GenericExport
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Comma-separated list of the Mods entries, each passed through SQLQuotes, used as the SQL IN
    ''' list; it stays empty when Mods is "%", so the query then has no module filter.
    ''' </summary>
    Dim ExportModules_IN As String = ""
    Dim ExportMods As String = ""

#Region "	PAGE LOAD"

    ''' <summary>
    ''' Response.End stops the request for anonymous users, so CheckAndInitPage and the grid row
    ''' commands only run when the current login ID is positive.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IGWebAppSecure.GetCurrentLoginID <= 0 Then
            Response.Clear()
            Response.Write("You need to be logged in to process exports.")
            Response.End()
        Else
            CheckAndInitPage()
        End If
    End Sub

    Private Sub CheckAndInitPage()

        ' Title only decorates the heading, and it is HTML-encoded before it goes into the label
        ' text.
        Dim sTitle As String = NZStr(Request.QueryString("Title"), "")
        lblExportTitle.Text = "Export Manager" & (IIf(Len(sTitle) > 0, " (" & Server.HtmlEncode(sTitle) & ")", ""))

        ' Mods is checked on every request, postbacks included, so a missing Mods value ends the
        ' request before any export can run.
        ExportMods = NZStr(Request.QueryString("Mods"), "")
        ExportModules_IN = ""
        If Len(ExportMods) <= 0 Then
            Response.Clear()
            Response.Write("You need to specify allowed export modules (Mods) to process exports.")
            Response.End()
        ElseIf ExportMods <> "%" Then
            ' For example, Mods "A| B||C" splits into four pieces; the empty one is skipped and
            ' the rest are trimmed, giving three quoted entries joined by commas.
            Dim arrMods() As String = Split(ExportMods, "|")
            For i = LBound(arrMods) To UBound(arrMods)
                If Len(Trim$(arrMods(i))) > 0 Then
                    ExportModules_IN &= IIf(Len(ExportModules_IN) > 0, ",", "") & SQLQuotes(Trim$(arrMods(i)), DBType.DBStringN)
                End If
            Next
        End If

        ' The list is bound only on the first request, so a postback does not rebuild it before
        ' RowCommand handles the clicked row.
        If Not IsPostBack Then
            With GridView1
                Dim strSQL As String = ""
                ' The LEFT JOIN keeps exports whose LoginID has no matching login, which then show
                ' an empty Exported By; the newest export is listed first.
                strSQL = "SELECT ExportID,ExportDescription,ExportFormat,ExportedOn,SL.DispName AS [Exported By] FROM tblMainExportSetup ME " &
                "LEFT OUTER JOIN tblSecLogins SL ON ME.LoginID=SL.LoginID" &
                IIf(Len(ExportModules_IN) > 0, " WHERE Module IN (" & ExportModules_IN & ")", "") &
                " ORDER BY ExportedOn DESC"
                Dim dtExports As DataTable = Nothing
                ExecSQLDR(strSQL, dtExports)
                .DataSource = dtExports
                .DataBind()
            End With
        End If

    End Sub

    ''' <summary>
    ''' Only the "Exp" command does anything, and its CommandArgument is passed on as the export ID.
    ''' </summary>
    Private Sub GridView1_RowCommand(sender As Object, e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles GridView1.RowCommand

        Dim cmd As String = ""
        Select Case e.CommandName
            Case "Exp"
                ProcessExport(e.CommandArgument)
        End Select
    End Sub

    ''' <summary>
    ''' Stamps the export as run, reads its setup row, selects every row from the configured source
    ''' and sends them as tab-delimited text or CSV. Checks that fail jump to L0 with a message, and
    ''' runtime errors go through L1.
    ''' </summary>
    Private Sub ProcessExport(ExpID As String)
        'initialise variables for your processing
        On Error GoTo L1
        Dim strMsg As String = ""
        Dim dtTbl As DataTable
        If Len(ExpID) <= 0 Then
            strMsg = "ExportID not specified."
            GoTo L0
        End If
        ' The UPDATE runs first and the SELECT comes last in the batch, so the returned rows are
        ' the setup row; zero rows means the ID is not in tblMainExportSetup.
        Dim sSQL As String = "UPDATE tblMainExportSetup SET ExportedOn=GETDATE(),LoginID=" & GetCurrentLoginID() &
        " WHERE ExportID=" & SQLQuotes(ExpID, DBType.DBStringN) &
        "; SELECT ExportFileName,ExportFormat,Export_TblViewFn,Export_OrderBy,Export_IncludeHeaderColNames FROM tblMainExportSetup WHERE ExportID=" & SQLQuotes(ExpID, DBType.DBStringN)
        dtTbl = Nothing
        If ExecSQLDR(sSQL, dtTbl) <= 0 Then
            strMsg = "ExportID not found in tblMainExportSetup"
            GoTo L0
        End If
        Dim sFileName As String = NZStr(dtTbl.Rows(0)("ExportFileName"), "")
        If Len(sFileName) <= 0 Then
            sFileName = ExpID
        Else
            ' The {{DateTime}} placeholder becomes the current time formatted as yyyyMMdd HHmmss,
            ' with a space between the date and the time.
            sFileName = Replace(sFileName, "{{DateTime}}", Format(Now(), "yyyyMMdd HHmmss"))
        End If
        ' Only the last path segment is kept, so "a\b\rep.csv" becomes "rep.csv".
        sFileName = System.IO.Path.GetFileName(sFileName)
        Dim sFmt As String = NZStr(dtTbl.Rows(0)("ExportFormat"), "")
        Dim bIncludeColNames As Boolean
        Dim sOrderBy As String

        ' The source name goes through SanitizeField with a limit of 50, and an empty result
        ' aborts the export.
        Dim sTblViewFn As String = SanitizeField(NZStr(dtTbl.Rows(0)("Export_TblViewFn"), ""), 50)
        If Len(sTblViewFn) <= 0 Then
            strMsg = "Export_TblViewFn missing"
            GoTo L0
        End If
        ' An empty order-by value leaves the ORDER BY clause out of the query.
        sOrderBy = CheckSanitizeField((NZStr(dtTbl.Rows(0)("Export_OrderBy"), "")))
        ' Any nonzero flag turns the header row on, and a null flag counts as 0.
        bIncludeColNames = (NZInt(dtTbl.Rows(0)("Export_IncludeHeaderColNames"), 0) <> 0)

        sSQL = "SELECT * FROM " & sTblViewFn & IIf(Len(sOrderBy) > 0, " ORDER BY " & sOrderBy, "")
        ModuleLog("GenericExport.aspx ProcessExport: " & sSQL)

        dtTbl = Nothing
        ' A source that returns no rows takes the error path, so the user gets a message instead
        ' of an empty file.
        If ExecSQLDR(sSQL, dtTbl) <= 0 Then
            strMsg = "No export records found for ExportID " & ExpID
            GoTo L0
        End If
        ' The format is compared in lower case, so "TAB" also gives tab-delimited output; every
        ' other value, empty included, gives CSV.
        Select Case LCase$(sFmt)
            Case "tab"
                SendTXT(dtTbl, sFileName, bIncludeColNames, vbTab)
            Case Else
                SendCSV(dtTbl, sFileName, bIncludeColNames)
        End Select
        ' Keeps the success path from falling into the error labels below.
        Exit Sub

        'all following lines executed only in case of errors
L0:
        ' Discards any pending output and replaces it with the message as text/html, then logs it
        ' with ErrorNotify severity.
        Context.Response.Clear()
        Context.Response.ContentType = "text/html"
        If Len(strMsg) <= 0 Then strMsg = "An error occurred while generating the data-please contact support."
        Context.Response.Write(strMsg)

        ModuleLog("Error in SyveVex.ExportCSV.ashx.ProcessRequest() (ExportID:" & ExpID & ") Error: " & strMsg, SeverityLvl.ErrorNotify)
        Exit Sub
L1:
        ' Reached through On Error GoTo L1; it builds the message from Err and then reuses the L0
        ' output.
        strMsg = "Err.Number=" & Err.Number & "; Err.Description=" & Err.Description
        GoTo L0

    End Sub

#End Region

End Class
