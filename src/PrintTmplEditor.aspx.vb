Public Class PrintTmplEditor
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
        If Not Page.IsPostBack Then ResetPage()
    End Sub

    Private Sub ResetPage()
        ' create standalone sub to reset page
        ResetDDL()
        ClearForm()
    End Sub

    Private Sub ResetDDL()
        ' break this segment of code to standalone sub
        ' to reset dropdown list.
        iddlTemplates.Items.Clear()
        iddlTemplates.ConnectionString = modData.ConnStr
        iddlTemplates.Populate(True, "- New Template -", "")
    End Sub

    Private Sub ClearForm()
        ' clears textbox content if not dropdown selection
        ' or if data loading failed.
        txtTemplateID.Text = ""
        txtTemplateName.Text = ""
        txtTemplateCode.Text = ""
        lblMsg.Text = ""
    End Sub

    Private Sub btnLoad_Click( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles btnLoad.Click
        Dim dt As DataTable

        lblMsg.Text = ""
        If Len(iddlTemplates.SelectedValue) > 0 Then
            dt = New DataTable
            If ExecSQLDRSvc( _
                "SELECT TemplateName, TemplateCode FROM tblPrintTemplates WHERE TemplateID=" & SQLQuotes(iddlTemplates.SelectedValue, DBType.DBStringN), _
                dt, 240, False) > 0 Then
                txtTemplateID.Text = iddlTemplates.SelectedValue
                txtTemplateName.Text = NZStr(dt.Rows(0)("TemplateName"), "")
                txtTemplateCode.Text = NZStr(dt.Rows(0)("TemplateCode"), "")
            End If
            dt = Nothing
        Else ' New Template; clear all inputs
            ClearForm()
        End If
    End Sub

    Private Sub btnUpdate_Click( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles btnUpdate.Click

        lblMsg.Text = ""
        If PrintMain.UpdateTemplate( _
            txtTemplateID.Text, txtTemplateName.Text, txtTemplateCode.Text) Then
            ' data saved successfully; reset ddl
            ResetDDL()
            lblMsg.Text = "Template saved."
        Else
            lblMsg.Text = _
                "An unidentified error occurred while trying to save template. " & _
                "If this happens again, please check with support for assistance."
        End If

    End Sub

    Private Sub btnDel_Click( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles btnDel.Click

        Dim strDelTemplate As String

        lblMsg.Text = ""
        strDelTemplate = iddlTemplates.SelectedValue
        If PrintMain.DelTemplate(strDelTemplate) Then
            ResetPage()
            lblMsg.Text = "Template " & strDelTemplate & " deleted."
        End If

    End Sub

End Class
