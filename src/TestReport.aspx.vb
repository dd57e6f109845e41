''' <summary>
''' Runs a chosen report with three text parameters, either as HTML written straight into the
''' response or as a PDF print job, using the chosen page template, that is then fetched. Both paths
''' need a report selected. When the session holds no RecipientString, both put "Target LIKE N'%'"
''' there for the duration of the call and blank it afterwards. GetDT maps short type names to
''' clsReportParser.DBType values.
''' </summary>
Public Class TestReport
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

        ' Filling the dropdowns only on the first request keeps a postback from clearing the
        ' selections the buttons read.
        If Not Page.IsPostBack Then Reset()

    End Sub

    Private Sub Reset()

        ' Fill DDL iddlReports with ReportName's in the table tblMainReports
        iddlReports.Items.Clear()
        iddlReports.ConnectionString = modData.ConnStr
        iddlReports.Populate( _
            False, _
            "", _
            "")

        ' Fill DDL iddlPageTmpls with PageTemplateID's in the table tblMainReportPageTmpl
        iddlPageTmpls.Items.Clear()
        iddlPageTmpls.ConnectionString = modData.ConnStr
        iddlPageTmpls.Populate( _
            True, _
            "", _
            "")

        ' Reports run on the application's own database connection, which is not sent to the browser
        txtCnn.Enabled = False

    End Sub

    Private Sub btnPDF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPDF.Click

        ' Generate PDF
        GenPDF()

    End Sub

    Private Sub btnHTML_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHTML.Click

        ' Generate HTML
        GenHTML()

    End Sub

    Private Sub GenHTML()

        Dim bClearRcpt As Boolean
        Dim strOutput As String
        Dim strErrMsg As String

        If Len(iddlReports.SelectedValue) > 0 Then

            ' Len treats a missing session entry like an empty one; an existing RecipientString is
            ' left in place and not cleared afterwards.
            If Len(Web.HttpContext.Current.Session("RecipientString")) = 0 Then

                bClearRcpt = True
                Web.HttpContext.Current.Session("RecipientString") = "Target LIKE N'%'"

            End If

            strErrMsg = String.Empty
            Dim strDebugLogMsg As String = String.Empty
            ' The error and debug messages are written below the report output only if the call
            ' leaves them non-empty.
            strOutput = PrintMain.RequestGenReport( _
                iddlReports.SelectedValue, _
                modData.ConnStr, _
                txtP1.Text, _
                txtP2.Text, _
                txtP3.Text, False, False, False, strErrMsg, True, strDebugLogMsg)

            ' Setting the entry to an empty string rather than removing it still lets the next run
            ' apply the default again.
            If bClearRcpt = True Then Web.HttpContext.Current.Session("RecipientString") = ""

            If Len(strOutput) > 0 Then

                Response.Clear()
                Response.Write(strOutput)
                If Len(strErrMsg) > 0 Then
                    ' Error text is HTML-encoded before output, and debug text also has its CRLF
                    ' line breaks turned into <BR>.
                    Response.Write("<BR><BR><BR>ErrMsg:<BR>" & Web.HttpContext.Current.Server.HtmlEncode(strErrMsg))
                End If
                If Len(strDebugLogMsg) > 0 Then
                    Response.Write("<BR><BR><BR>DebugLogMsg:<BR>" & Replace(Web.HttpContext.Current.Server.HtmlEncode(strDebugLogMsg), vbCrLf, "<BR>"))
                End If
                Web.HttpContext.Current.ApplicationInstance.CompleteRequest()

            Else

                lblMsg.Text = "No output generated!"

            End If

        Else

            lblMsg.Text = "Please select a report to print!"

        End If

    End Sub

    Private Sub GenPDF()

        Dim intJobID As Integer
        Dim bClearRcpt As Boolean

        If Len(iddlReports.SelectedValue) > 0 Then

            If Len(Web.HttpContext.Current.Session("RecipientString")) = 0 Then

                bClearRcpt = True
                Web.HttpContext.Current.Session("RecipientString") = "Target LIKE N'%'"

            End If

            ' Unlike GenHTML, this passes the page template and the chkImp setting; the job ID it
            ' returns must be positive before the job is fetched.
            intJobID = PrintMain.RequestPrintReport( _
                iddlReports.SelectedValue, _
                iddlPageTmpls.SelectedValue, _
                modData.ConnStr, _
                txtP1.Text, _
                txtP2.Text, _
                txtP3.Text, _
                chkImp.Checked, _
                lblMsg.Text, _
                True, _
                "")

            If intJobID > 0 Then

                PrintMain.FetchPrintJob(intJobID, True, 500, 500, lblMsg.Text, "")

            End If

            ' The default recipient filter stays in place until after the fetch, so both calls see
            ' it.
            If bClearRcpt = True Then Web.HttpContext.Current.Session("RecipientString") = ""

        Else

            lblMsg.Text = "Please select a report to print!"

        End If

    End Sub

    ''' <summary>
    ''' Case is ignored, so "Date" and "DATE" both give DBDate; any unrecognised or empty name falls
    ''' back to DBStringN.
    ''' </summary>
    Private Function GetDT(ByVal DTStr As String) As clsReportParser.DBType

        Select Case LCase(DTStr)
            Case "str"
                Return clsReportParser.DBType.DBString
            Case "date"
                Return clsReportParser.DBType.DBDate
            Case "datetime"
                Return clsReportParser.DBType.DBDateTime
            Case "shortdatetime"
                Return clsReportParser.DBType.DBShortDateTime
            Case "numeric"
                Return clsReportParser.DBType.DBNumeric
            Case Else
                Return clsReportParser.DBType.DBStringN
        End Select

    End Function

End Class
