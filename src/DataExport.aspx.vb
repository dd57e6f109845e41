Public Class DataExport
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
        If Not Page.IsPostBack Then

            'Put user code to initialize the page here

            ddlListViews.SQLString = "SELECT Description,SQLQuery FROM TblMainExport WHERE " & CStr(System.Web.HttpContext.Current.Session("RecipientString"))
            ddlListViews.ConnectionString = ConnStr
            ddlListViews.Populate(True, "- Select an items -", "")
        End If

    End Sub

    Private Sub btnExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExport.Click
        Dim strSQL As String
        Dim dt As DataTable = Nothing

        strSQL = ddlListViews.SelectedItem.Value
        If ddlFormat.SelectedItem.Text = "Excel" Then
            If ExecSQLDRCustom(strSQL, dt, ConnStr, 240, False, "") > 0 Then
                SendHTML(dt, ddlListViews.SelectedItem.Text & ".xls")
            Else
                Response.Write("Please Specify URL/HTML")

            End If
        Else
            If ExecSQLDRCustom(strSQL, dt, ConnStr, 240, False, "") > 0 Then
                SendCSV(dt, ddlListViews.SelectedItem.Text & ".csv", True)
            Else
                Response.Write("Please Specify URL/HTML")
            End If
        End If
    End Sub
End Class
