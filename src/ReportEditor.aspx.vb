''' <summary>
''' Edits stored report definitions. Choosing a report in iddlReports and pressing btnLoad copies
''' its stored row into the form fields, btnUpdate sends every field back through UpdateReport, and
''' btnDel removes the selected report through DelReport. The dropdowns are filled only on the first
''' request, and on postbacks the controls keep their own state, so each handler reads whatever the
''' user left in them. After a save only the report list is refilled, while after a delete the whole
''' page is reset. The report type is stored as "Crystal", "URL" or an empty string, and it is
''' mapped to and from the radio list on load and save.
''' </summary>
Public Class ReportEditor
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents iddlReports As iControls.iDropDownList
    Protected WithEvents btnLoad As System.Web.UI.WebControls.Button
    Protected WithEvents btnDel As iControls.ConfirmationButton
    Protected WithEvents btnUpdate As System.Web.UI.WebControls.Button
    Protected WithEvents lblMsg As System.Web.UI.WebControls.Label
    Protected WithEvents txtReportID As System.Web.UI.WebControls.TextBox
    Protected WithEvents rblReportType As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents iddlDispCat As iControls.iDropDownList
    Protected WithEvents txtReportName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDescription As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDispOrder As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtParams As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPopupParams As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTarget As System.Web.UI.WebControls.TextBox
    Protected WithEvents iddlTemplates As iControls.iDropDownList
    Protected WithEvents iddlPaper As iControls.iDropDownList
    Protected WithEvents chkLandscape As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtScale As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtReportHTML As System.Web.UI.WebControls.TextBox

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Page.IsPostBack Then
            ' Refilling on postbacks would rebuild the lists before the click handlers read the
            ' user's selections.
            ResetPage()
        End If
    End Sub

    Private Sub ResetPage()
        ResetDDL()
        ResetDDL2()
        ' ClearForm runs after both fills so that its SelectedIndex = 0 lines act on lists that
        ' already have their items.
        ClearForm()
    End Sub

    ''' <summary>
    ''' This is called again after each save and delete, so a newly saved or removed report is
    ''' reflected in the list.
    ''' </summary>
    Private Sub ResetDDL()
        iddlReports.Items.Clear()
        iddlReports.ConnectionString = ConnStr
        iddlReports.Populate(True, "- New Report -", "")
    End Sub

    Private Sub ResetDDL2()
        iddlTemplates.Items.Clear()
        iddlTemplates.ConnectionString = ConnStr
        iddlTemplates.Populate(True, "", "")

        iddlPaper.Items.Clear()
        iddlPaper.ConnectionString = ConnStr
        iddlPaper.Populate(False, "", "")

        iddlDispCat.Items.Clear()
        iddlDispCat.ConnectionString = ConnStr
        iddlDispCat.Populate(True, "- Do not display -", "")
    End Sub

    Private Sub ClearForm()
        ' Any line that throws, for example a value that is absent from its list, is skipped, so
        ' the remaining fields are still reset.
        On Error Resume Next
        txtReportID.Text = ""
        rblReportType.SelectedValue = "Default"
        iddlDispCat.SelectedValue = ""
        txtReportName.Text = ""
        txtDescription.Text = ""
        txtPopupParams.Text = ""
        txtParams.Text = ""
        txtTarget.Text = ""
        ' These two defaults match the fallbacks that btnUpdate_Click gives NZInt for the display
        ' order (0) and NZSng for the scale (100).
        txtDispOrder.Text = "0"
        txtReportHTML.Text = ""

        iddlTemplates.SelectedIndex = 0
        iddlPaper.SelectedIndex = 0
        chkLandscape.Checked = False
        txtScale.Text = "100"
        lblMsg.Text = ""
    End Sub

    Private Sub btnLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoad.Click
        ' Any failing line, for example a stored template, paper or category ID missing from its
        ' list, is skipped and the remaining fields are still filled. ClearForm runs first, so a
        ' skipped field shows its reset value and not the previously loaded report's.
        On Error Resume Next
        lblMsg.Text = ""
        ' An empty selected value only clears the form, leaving the report ID empty for a new
        ' report.
        If Len(iddlReports.SelectedValue) > 0 Then
            Dim dt As DataTable = Nothing
            If GetReportData(iddlReports.SelectedValue, dt, False) Then
                ' The form is cleared only after GetReportData returns True, so a failed lookup
                ' leaves the current fields untouched.
                ClearForm()
                ' The ID comes from the dropdown rather than from the row, and btnUpdate_Click
                ' later passes this text as the report ID.
                txtReportID.Text = iddlReports.SelectedValue
                txtDescription.Text = NZStr(dt.Rows(0).Item("Description"), "")
                txtTarget.Text = NZStr(dt.Rows(0).Item("Target"), "")
                txtReportHTML.Text = NZStr(dt.Rows(0).Item("ReportSrc"), "")
                iddlTemplates.SelectedValue = dt.Rows(0).Item("PrintTemplateID")
                iddlPaper.SelectedValue = dt.Rows(0).Item("PrintPaperID")
                ' Any nonzero stored value counts as landscape.
                chkLandscape.Checked = (dt.Rows(0).Item("PrintLandscape") <> 0)
                ' The scale shows up to two decimals, so 85.5 gives "85.5", 100 gives "100" and
                ' 92.333 gives "92.33".
                txtScale.Text = Format(dt.Rows(0).Item("PrintScale"), "0.##")
                txtParams.Text = NZStr(dt.Rows(0).Item("ParamData"), "")
                txtDispOrder.Text = NZInt(dt.Rows(0).Item("DispOrder"), 0)
                txtReportName.Text = NZStr(dt.Rows(0).Item("ReportName"), "")
                txtPopupParams.Text = NZStr(dt.Rows(0).Item("PopupParams"), "")
                iddlDispCat.SelectedValue = NZStr(dt.Rows(0).Item("DisplayCategory"), "")
                ' The match ignores case, so a stored "CRYSTAL" selects "Crystal", while an empty,
                ' null or unrecognised type selects "Default".
                Select Case LCase(NZStr(dt.Rows(0).Item("ReportType"), ""))
                    Case "crystal"
                        rblReportType.SelectedValue = "Crystal"
                    Case "url"
                        rblReportType.SelectedValue = "URL"
                    Case Else
                        rblReportType.SelectedValue = "Default"
                End Select
            End If
            dt = Nothing
        Else
            ClearForm()
        End If
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        lblMsg.Text = ""
        Dim res As Boolean
        Dim rtype As String = ""
        ' This is the reverse of the load mapping, except that "Default" is saved as an empty
        ' string, so a report loaded with an unrecognised type is saved back with "".
        Select Case LCase(rblReportType.SelectedValue)
            Case "crystal"
                rtype = "Crystal"
            Case "url"
                rtype = "URL"
            Case Else
                rtype = ""
        End Select
        ' NZInt is given 7 as the fallback for the paper ID, NZSng 100 for the scale and NZInt 0
        ' for the display order.
        res = UpdateReport(txtReportID.Text, txtReportName.Text, txtDescription.Text, txtTarget.Text, _
                           iddlDispCat.SelectedValue, txtReportHTML.Text, iddlTemplates.SelectedValue, NZInt(iddlPaper.SelectedValue, 7), _
                           chkLandscape.Checked, NZSng(txtScale.Text, 100), _
                           txtParams.Text, NZInt(txtDispOrder.Text, 0), txtPopupParams.Text, rtype)
        ' Only the report list is refilled, and the form keeps what was entered so editing can
        ' continue.
        If res = True Then
            ResetDDL()

            lblMsg.Text = "Report saved."
        Else
            lblMsg.Text = "An unidentified error occurred while trying to save report. If this happens again, please check with support for assistance."
        End If
    End Sub

    Private Sub btnDel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDel.Click
        lblMsg.Text = ""
        ' The ID is read before ResetPage refills iddlReports, which changes its selection,
        ' because the message needs the deleted ID.
        Dim myID As String = iddlReports.SelectedValue
        ' When DelReport returns False, the page and its fields stay as they were and no message
        ' is shown.
        If DelReport(myID) Then
            ResetPage()
            lblMsg.Text = "Report " & myID & " deleted."
        End If
    End Sub

End Class
