Imports System.Web.HttpContext
Imports IGWebAppSecure.Main
''' <summary>
''' Builds the current user's report shortcut list as HTML on load. GetReportsLI groups the rows,
''' GenLinkHTML turns each row into a list item, and GenPopup renders rows that carry popup
''' settings.
''' </summary>
Public Class ReportHome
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

        Dim strRptCat As String
        Dim strContent As String

        ' A missing RptCat query value becomes an empty string before it is passed to GetReportsLI
        ' as the category filter.
        strRptCat = NZStr(Request.QueryString("RptCat"), "")

        ' Get HTML for report shortcuts
        strContent = GetReportsLI(strRptCat)
        ' The no-reports message replaces an empty result, whether the list call failed or
        ' returned no rows.
        If Len(strContent) = 0 Then
            strContent = "<span class=""noreport"">You have no reports.</span>"
        End If

        ' Set content of litReportShortcuts
        litReportShortcuts.Text = strContent

    End Sub

    ''' <summary>
    ''' Takes rows in the order the list call returns them and compares each only with the previous
    ''' one, so a category that comes back after another gets a second heading. For example,
    ''' categories A, A, B give
    ''' &lt;span&gt;A&lt;/span&gt;&lt;ul&gt;&lt;li/&gt;&lt;li/&gt;&lt;/ul&gt;&lt;span&gt;B&lt;/span&gt;&lt;ul&gt;&lt;li/&gt;&lt;/ul&gt;.
    ''' Returns an empty string when the list call returns False.
    ''' </summary>
    Private Function GetReportsLI(ByVal strCat As String) As String
        Dim strRtn As String = ""
        Dim dt As DataTable = Nothing
        Dim dr As DataRow
        Dim strSubcatPrev As String = String.Empty
        Dim strSBCatCSS As String
        Dim bListOpen As Boolean = False
        Dim strLICSS As String = ""
        If PrintMain.GetUserReportsList(dt, True, strCat) = True Then

            For Each dr In dt.Rows

                ' Check for category change
                If StrComp(strSubcatPrev, NZStr(dr("CategoryName"), ""), CompareMethod.Binary) <> 0 Then

                    If bListOpen = True Then

                        strRtn &= "" & vbCrLf & "</ul>"
                        bListOpen = False

                    End If

                    strSubcatPrev = NZStr(dr("CategoryName"), "")

                    ' A blank category name still closes the earlier list but writes no heading,
                    ' so its items form an unlabelled list.
                    If Len(strSubcatPrev) > 0 Then

                        strSBCatCSS = NZStr(dr("CategoryCSS"), "")
                        If Len(strSBCatCSS) > 0 Then

                            strRtn &= "" & vbCrLf & "<span class=""" & strSBCatCSS & """>" & strSubcatPrev & "</span>"

                        Else

                            strRtn &= "" & vbCrLf & "<span>" & strSubcatPrev & "</span>"

                        End If

                    End If

                End If

                ' Open the UL if not already open.
                If bListOpen = False Then

                    strRtn &= "" & vbCrLf & IIf(Len(strLICSS) > 0, "<ul class='" & strLICSS & "'>", "<ul>")
                    bListOpen = True

                End If

                strRtn &= "" & vbCrLf & _
                    GenLinkHTML( _
                        NZStr(dr("ReportID"), ""), _
                        NZStr(dr("ReportType"), ""), _
                        NZStr(dr("ReportName"), ""), _
                        NZStr(dr("Description"), ""), _
                        NZStr(dr("PopupParams"), ""), _
                        NZStr(dr("NameCSS"), ""), _
                        NZStr(dr("DescCSS"), ""), _
                        "<li>", _
                        "</li>")

            Next

            ' Close the ul
            If bListOpen = True Then strRtn &= "" & vbCrLf & "</ul>"

        End If

        dt = Nothing
        dr = Nothing

        Return strRtn

    End Function

    ''' <summary>
    ''' Picks the link target from ReportType, ignoring case, then renders a plain anchor or a popup
    ''' link plus a description span, all wrapped in Prepend and Append. Unknown or empty types fall
    ''' through to ReportMain.aspx.
    ''' </summary>
    Private Function GenLinkHTML( _
            ByVal ReportID As String, _
            ByVal ReportType As String, _
            ByVal ReportName As String, _
            ByVal Description As String, _
            ByVal PopupParams As String, _
            ByVal NameCSS As String, _
            ByVal DescriptionCSS As String, _
            Optional ByVal Prepend As String = "<li>", _
            Optional ByVal Append As String = "</li>") As String

        Dim strHTML As String

        Dim strURL As String
        Dim strExportPart As String
        Dim strSQL As String
        Dim strErrMsg As String
        strURL = ""
        Select Case LCase(ReportType)
            Case "url"

                ' For "url" the stored ReportSrc becomes the href unchanged; the error text is not
                ' examined, and an empty lookup leaves the href empty.
                strSQL = "SELECT ReportSrc FROM tblMainReports WHERE ReportID=" & SQLQuotes(ReportID, DBType.DBStringN)
                strErrMsg = ""
                strURL = NZStr(ExecSQLScalar(strSQL, , False, strErrMsg), "")

            Case "crystal"

                ' Trimming the trailing slash keeps a single separator: ApplicationPath "/" gives
                ' "/Reports/ReportCrystal.aspx?RID=7", while "/app" gives
                ' "/app/Reports/ReportCrystal.aspx?RID=7".
                strURL = HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c) & "/Reports/ReportCrystal.aspx?RID=" & Uri.EscapeDataString(ReportID)

            Case "crystal2"

                ' Each inner URL is escaped as a whole value, so its own ? and & stay inside the
                ' parameter: RID 7 gives
                ' DefineURL=..%2FReports%2FReportCrystal.aspx%3FRID%3D7%26OutputFormat%3Ddefine.
                strURL = HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c) & "/BCMain/basepg.htm?widgets=Widgets/ExportParamInput.bcw.htm&DefineURL=" & Uri.EscapeDataString("../Reports/ReportCrystal.aspx?RID=" & ReportID & "&OutputFormat=define") & "&GenURL=" & Uri.EscapeDataString("../Reports/ReportCrystal.aspx?RID=" & ReportID) & "&title=" & Uri.EscapeDataString(ReportName) & "&subtitle=" & Uri.EscapeDataString(Description)

            Case "exportwebpartid"

                strSQL = "SELECT ReportSrc FROM tblMainReports WHERE ReportID=" & SQLQuotes(ReportID, DBType.DBStringN)
                strErrMsg = ""
                ' Here ReportSrc is not a link but a value handed to the export widget as
                ' ExportWebPartID.
                strExportPart = NZStr(ExecSQLScalar(strSQL, , False, strErrMsg), "")
                strURL = HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c) & "/BCMain/basepg.htm?widgets=Widgets/ExportParamInput.bcw.htm&ExportWebPartID=" & Uri.EscapeDataString(strExportPart) & "&title=" & Uri.EscapeDataString(ReportName) & "&subtitle=" & Uri.EscapeDataString(Description)

            Case Else

                strURL = HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c) & "/Reports/ReportMain.aspx?RID=" & Uri.EscapeDataString(ReportID)

        End Select

        ' Check if iPopup data is present
        If Len(PopupParams) > 0 Then

            strHTML = GenPopup( _
                Replace(ReportName, vbCrLf, "<br/>"), _
                NameCSS, _
                strURL, _
                PopupParams)

        Else

            strHTML = "<a href=""" & strURL & """ class=""" & NameCSS & """>" & Replace(ReportName, vbCrLf, "<br/>") & "</a>"

        End If
        ' The description is shown only when it differs from the name after dropping CR and LF,
        ' trimming spaces and lowercasing. For example, "Sales Summary" against "sales summary"
        ' plus a line break counts as equal, so only an empty span is written.
        If LCase(Trim(Replace(Replace(ReportName, vbCr, ""), vbLf, ""))) <> LCase(Trim(Replace(Replace(Description, vbCr, ""), vbLf, ""))) Then

            strHTML &= "<span class=""" & DescriptionCSS & """>- " & Replace(Description, vbCrLf, "<br/>") & "</span>"

        Else

            strHTML &= "<span class=""" & DescriptionCSS & """></span>"

        End If

        strHTML = Prepend & strHTML & Append

        Return strHTML

    End Function

    ''' <summary>
    ''' Splits PopupData on "|" and reads the first five fields as width, height, resizable, menubar
    ''' and toolbar. Under On Error Resume Next a missing field's assignment is skipped. So
    ''' "800|600" keeps resizable, menubar and toolbar at True.
    ''' </summary>
    Private Function GenPopup( _
            ByVal Title As String, _
            ByVal TitleCSS As String, _
            ByVal URL As String, _
            ByVal PopupData As String) As String

        On Error Resume Next

        Dim sWidth As Integer = 500
        Dim sHeight As Integer = 500
        Dim bResizable As Boolean = True
        Dim bMenubar As Boolean = True
        Dim bToolbars As Boolean = True
        Dim arrDetails() As String

        'sWidth, sHeight, left, top, resizable, maximize, menubar, toolbar, locations, directories, status, scrollbars, dependent

        arrDetails = Split(PopupData, "|")

        sWidth = NZInt(arrDetails(0), 500)
        sHeight = NZInt(arrDetails(1), 500)
        ' Any nonzero number counts as True; only 0 turns the option off.
        bResizable = IIf(NZInt(arrDetails(2), 1) = 0, False, True)
        bMenubar = IIf(NZInt(arrDetails(3), 1) = 0, False, True)
        bToolbars = IIf(NZInt(arrDetails(4), 1) = 0, False, True)

        ' Title already has <br/> in place of line breaks, so the ten-character cut counts tag
        ' characters: "Q1", CRLF, "Sales" becomes "Q1<br/>Sal".
        Return JSPopupWindowHTML(URL, Mid(Title, 1, 10), Title, sWidth, sHeight, bResizable, bMenubar, bToolbars, True, TitleCSS)

    End Function

End Class
