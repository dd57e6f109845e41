Option Explicit On
Imports System.Web.UI.WebControls
Imports IGWebAppSecure

Public Class GenericImport
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Built the same way as the export list; it stays empty for "%".
    ''' </summary>
    Dim ImportModules_IN As String = ""
    Dim ImportMods As String = ""
    ''' <summary>
    ''' Set in CheckAndInitPage for Security Admin members, and read in RowCreated to show or hide
    ''' the grid's last column.
    ''' </summary>
    Dim IsAdmin As Boolean = False

#Region "  PAGE LOAD"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Cleared on every load so errors from an earlier postback do not stay on the page.
        lblError.Text = ""

        If IGWebAppSecure.GetCurrentLoginID <= 0 Then
            Response.Clear()
            Response.Write("You need to be logged in to process imports.")
            Response.End()
        Else
            CheckAndInitPage()
        End If

    End Sub

    Protected Sub btnUpload_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpload.Click
        PreImportProcess()
    End Sub

    ''' <summary>
    ''' Saves the first uploaded file under LogDir, then runs DoImport on it. When NoSvc is nonzero
    ''' it passes False and then runs spMain_ExecuteImportSP within the request; otherwise it passes
    ''' True. Any exception is appended to lblError and written to ImportLog.
    ''' </summary>
    Protected Sub PreImportProcess()

        Dim sExtension As String = String.Empty
        Dim sFileName As String = String.Empty
        Dim sOriginalName As String = String.Empty

        Try
            lblError.Text = ""
            ' Only the first uploaded file is used; with no upload, sFileName stays empty and the
            ' import step below is skipped.
            If ruItems.UploadedFiles.Count > 0 Then
                sExtension = System.IO.Path.GetExtension(ruItems.UploadedFiles(0).FileName)
                sOriginalName = System.IO.Path.GetFileName(ruItems.UploadedFiles(0).FileName)
                ' For example, Mods "A|B" and an upload named data.xlsx give
                ' LogDir\A,B•data.xlsx•yyyyMMdd.xlsx, with today's date in place of yyyyMMdd.
                sFileName = LogDir & "\" & Replace(ImportMods, "|", ",") & "•" & sOriginalName & "•" & Format(Today, "yyyyMMdd") & sExtension
                ' The base path gets a trailing separator, so a sibling folder whose name merely
                ' starts with the LogDir name does not match. A path outside LogDir throws an
                ' IOException, which the Catch below reports.
                Dim sBaseDir As String = System.IO.Path.GetFullPath(LogDir & "\")
                If Not sBaseDir.EndsWith(IO.Path.DirectorySeparatorChar) Then sBaseDir &= IO.Path.DirectorySeparatorChar
                If Not System.IO.Path.GetFullPath(sFileName).StartsWith(sBaseDir, StringComparison.OrdinalIgnoreCase) Then
                    Throw New System.IO.IOException("Invalid import file name.")
                End If
                ruItems.UploadedFiles(0).SaveAs(sFileName, True)
            End If
            If Len(sFileName) > 0 Then
                Dim nSheetMatchCnt As Integer = 0
                Dim sSheetMatchDetails As String = ""
                ' Request.Params takes these values from any request collection, defaulting to
                ' empty, and they are passed through to DoImport unchanged.
                Dim sImportParam1 As String = NZStr(Request.Params("ImportParam1"), "")
                Dim sImportParam2 As String = NZStr(Request.Params("ImportParam2"), "")
                Dim sImportParam3 As String = NZStr(Request.Params("ImportParam3"), "")
                If NZInt(Request.Params("NoSvc"), 0) <> 0 Then
                    If DoImport(sFileName, ImportMods, lblError.Text, nSheetMatchCnt, sSheetMatchDetails, False, sImportParam1, sImportParam2, sImportParam3) Then
                        ExecSQLNonQuery("EXEC [dbo].[spMain_ExecuteImportSP]")
                        ' The reload script is registered only when DoImport succeeds, so the page
                        ' reloads and shows the new import status.
                        ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "refresh", "<script type='text/javascript'>document.location=document.location;</script>")
                    End If
                Else
                    If DoImport(sFileName, ImportMods, lblError.Text, nSheetMatchCnt, sSheetMatchDetails, True, sImportParam1, sImportParam2, sImportParam3) Then
                        ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "refresh", "<script type='text/javascript'>document.location=document.location;</script>")
                    End If
                End If
            End If
        Catch ex As Exception
            ' Appended as a list item to whatever DoImport already put into the label.
            lblError.Text = lblError.Text & "<li>" & ex.Message & "</li>"
            ImportLog("PreImportProcess> ex.Message> " & ex.Message)
        End Try

    End Sub

    Private Sub CheckAndInitPage()

        If IsUserInGroup(GetCurrentLoginID(), "Security Admin") Then IsAdmin = True
        Dim sTitle As String = NZStr(Request.QueryString("Title"), "")
        lblImportTitle.Text = "Import Manager" & (IIf(Len(sTitle) > 0, " (" & Server.HtmlEncode(sTitle) & ")", ""))

        ImportMods = NZStr(Request.QueryString("Mods"), "")
        ImportModules_IN = ""
        If Len(ImportMods) <= 0 Then
            Response.Clear()
            Response.Write("You need to specify allowed import modules (Mods) to process imports.")
            Response.End()
        ElseIf ImportMods <> "%" Then
            Dim arrMods() As String = Split(ImportMods, "|")
            For i = LBound(arrMods) To UBound(arrMods)
                If Len(Trim$(arrMods(i))) > 0 Then
                    ImportModules_IN &= IIf(Len(ImportModules_IN) > 0, ",", "") & SQLQuotes(Trim$(arrMods(i)), DBType.DBStringN)
                End If
            Next
        End If
        ' Finds whether any import for the permitted modules has a status containing PENDING or
        ' PROCESSING; with "%" every module is checked.
        Dim sSQL As String = "SELECT TOP 1 1 FROM [tblMainImportSetup] WHERE (ImportStatus LIKE '%PENDING%' OR ImportStatus LIKE '%PROCESSING%')" & IIf(Len(ImportModules_IN) > 0, " AND Module IN (" & ImportModules_IN & ")", "")
        If (NZInt(ExecSQLScalar(sSQL)) = 1) Then
            spnMsg.Style("display") = "block"
            divMain.Style("display") = "none"
            ' While such an import exists, the upload area is hidden and a timestamped message
            ' with a reload link is shown, and WakeImportService is called.
            lblMessage.Text = Now & ": Data import in progress. Please <a href='#' onclick='document.location=document.location;'>reload this page</a> to refresh import status."
            WakeImportService()
        Else
            spnMsg.Style("display") = "none"
            divMain.Style("display") = "block"
        End If

        ' The stored procedure receives the raw Mods string, pipe-separated or "%", rather than
        ' the quoted IN list. The grid is rebound on every request.
        sSQL = "EXEC dbo.spMain_ImportDetails_Get " & GetCurrentLoginID() & ", " & SQLQuotes(ImportMods, DBType.DBStringN)
        Dim dtImports As DataTable = Nothing
        ExecSQLDR(sSQL, dtImports)
        GridView1.DataSource = dtImports
        GridView1.DataBind()

    End Sub

    Private Sub GridView1_RowCreated(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles GridView1.RowCreated
        If (e.Row.RowType = DataControlRowType.DataRow) OrElse (e.Row.RowType = DataControlRowType.Header) Then
            ' The column index is taken from the declared columns, so the last declared column is
            ' shown only when IsAdmin is true.
            Dim iCol As Integer = Me.GridView1.Columns.Count - 1
            Me.GridView1.Columns(iCol).Visible = IsAdmin
        End If
    End Sub

#End Region

End Class
