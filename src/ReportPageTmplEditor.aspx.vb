''' <summary>
''' Edits report page templates stored in tblMainReportPageTmpl. The first request fills the
''' template dropdown and blanks the form. Load copies the selected template's description, HTML and
''' CSS into the text boxes, while a dropdown value of empty length clears the form instead. Update
''' saves the text boxes through PrintMain.UpdatePageTmpl and refills the dropdown. Delete removes
''' whatever the dropdown currently selects.
''' </summary>
Public Class ReportPageTmplEditor
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Refilling only on the first request matters: ResetDDL clears the items, so doing it on a
        ' postback would lose the selection before the click handlers read it.
        If Not Page.IsPostBack Then ResetPage()
    End Sub

    Private Sub ResetPage()

        ResetDDL()
        ClearForm()

    End Sub

    Private Sub ResetDDL()

        ' Fill DDL iddlPageTmpls with the PageTemplateID's in the table tblMainReportPageTmpl
        iddlPageTmpls.Items.Clear()
        iddlPageTmpls.ConnectionString = modData.ConnStr
        iddlPageTmpls.Populate( _
            True, _
            "- New Page Template -", _
            "")

    End Sub

    Private Sub ClearForm()

        txtPageTmplID.Text = ""
        txtDescription.Text = ""
        txtIncCSS.Text = ""
        txtIncHTML.Text = ""
        lblMsg.Text = ""

    End Sub

    Private Sub btnLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoad.Click

        lblMsg.Text = ""

        ' Load report page template
        If Len(iddlPageTmpls.SelectedValue) > 0 Then

            Dim dt As DataTable = Nothing
            Dim strSQL As String

            strSQL = _
                "SELECT Description, IncludeHTML, IncludeCSS " & _
                "FROM tblMainReportPageTmpl " & _
                "WHERE PageTemplateID=" & SQLQuotes(iddlPageTmpls.SelectedValue, DBType.DBStringN)

            ' When no row matches, the text boxes keep whatever they held before.
            If ExecSQLDR(strSQL, dt) > 0 Then

                txtPageTmplID.Text = iddlPageTmpls.SelectedValue
                txtDescription.Text = NZStr(dt.Rows(0).Item("Description"), "")
                txtIncHTML.Text = NZStr(dt.Rows(0).Item("IncludeHTML"), "")
                txtIncCSS.Text = NZStr(dt.Rows(0).Item("IncludeCSS"), "")

            End If

            dt = Nothing

        Else

            ClearForm()

        End If

    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click

        lblMsg.Text = ""

        ' The key saved is the ID typed in txtPageTmplID, not the dropdown selection.
        If PrintMain.UpdatePageTmpl( _
            txtPageTmplID.Text, _
            txtDescription.Text, _
            txtIncHTML.Text, _
            txtIncCSS.Text) = True Then

            ResetDDL()
            lblMsg.Text = "Page Template saved."

        Else

            lblMsg.Text = "An unidentified error occurred while trying to save data. If this happens again, please check with support for assistance."

        End If

    End Sub

    Private Sub btnDel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDel.Click

        Dim strPageTemplateID As String

        lblMsg.Text = ""

        strPageTemplateID = iddlPageTmpls.SelectedValue
        ' Deletion uses the dropdown selection, which may differ from the template loaded in the
        ' form; a False result leaves the message label empty.
        If PrintMain.DelPageTmpl(strPageTemplateID) = True Then

            ResetPage()
            lblMsg.Text = "Page Template " + strPageTemplateID + " deleted."

        End If

    End Sub
End Class
