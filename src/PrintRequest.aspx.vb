Option Strict On
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PrintRequest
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
        lblMsg.Text = "" ' clear error messages
        If Not Page.IsPostBack Then
            ' Add code to initialize object here
            iddlPaper.ConnectionString = modData.ConnStr
            iddlPaper.Populate(False, "", "")
            iddlTemplates.ConnectionString = modData.ConnStr
            iddlTemplates.Populate(True, "", "")
            lblMsg.Text = "This page is for pre-production testing only. Not for release. Allowing arbitary URIs/HTML to be printed constitutes a big security risk."
        End If
    End Sub

    Private Sub Button1_Click( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles Button1.Click

        Dim intJobID As Integer
        Dim sURL As String = txtURL.Text, uURL As Uri = Nothing, sAppURL As String = GetServerAppURL() & "/"

        lblMsg.Text = "" ' clear error messages
        ' Only addresses of this application are printed: one relative to it (a leading slash included) or one under it.
        If Len(sURL) > 0 Then
            If Uri.TryCreate(New Uri(sAppURL), sURL.TrimStart("/"c), uURL) AndAlso uURL.AbsoluteUri.StartsWith(sAppURL, StringComparison.OrdinalIgnoreCase) Then
                sURL = uURL.AbsoluteUri
            Else
                lblMsg.Text = "Only addresses of this application can be printed."
                Exit Sub
            End If
        End If
        If Len(iddlTemplates.SelectedValue) > 0 Then
            intJobID = PrintMain.RequestPrintHTML(sURL, iddlTemplates.SelectedValue, _
            modData.NZInt(iddlPaper.SelectedValue, 7), _
            chkLand.Checked, 100, txtIncHTML.Text, txtIncCSS.Text, _
            chkImp.Checked, lblMsg.Text)
        Else ' raw HTML from text box
            intJobID = PrintMain.RequestPrintHTML(sURL, _
            modData.NZInt(iddlPaper.SelectedValue, 7), _
            chkLand.Checked, 100, chkImp.Checked, lblMsg.Text)
        End If

        If intJobID > 0 Then
            PrintMain.FetchPrintJob(intJobID, True, 500, 500, "", "")
        End If

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles Button2.Click

        Dim intJobID As Integer

        lblMsg.Text = "" ' clear error messages
        If Len(iddlTemplates.SelectedValue) > 0 Then
            intJobID = PrintMain.RequestPrintHTMLText(txtHTML.Text, iddlTemplates.SelectedValue, _
            modData.NZInt(iddlPaper.SelectedValue, 7), chkLand.Checked, _
            100, txtIncHTML.Text, txtIncCSS.Text, _
            chkImp.Checked, lblMsg.Text)
        Else ' raw HTML from text box
            intJobID = PrintMain.RequestPrintHTMLText(txtHTML.Text, _
            modData.NZInt(iddlPaper.SelectedValue, 7), _
            chkLand.Checked, 100, _
            chkImp.Checked, lblMsg.Text)
        End If

        If intJobID > 0 Then
            PrintMain.FetchPrintJob(intJobID, True, 500, 500, "", "")
        End If

    End Sub
End Class
