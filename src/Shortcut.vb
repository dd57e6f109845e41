''' <summary>
''' Builds HTML fragments for desktop-style panels: shortcut lists read from the shortcut tables,
''' and task and event lists for the coming week. GetShortcutsDT and GetShortcutDT assemble SQL,
''' optionally ANDing in a filter string kept in the session under "RecipientString", and fill a
''' DataTable through ExecSQLDR. GetShortcutsLI, GenTaskList and the two event-list functions each
''' walk their rows, open a titled UL group when the category or day changes, and render every item
''' through GenShortcutHTML. GenShortcutHTML resolves the final URL from the shortcut action, then
''' emits a popup link through GenPopup, a plain anchor, or an unlinked span. ParseAction serves
''' "kbcreate" shortcuts by creating a knowledge-base item from a template and returning the URL to
''' edit it.
''' </summary>
Public Module Shortcut
    ''' <summary>
    ''' Returns ExecSQLDR's result, which callers treat as a row count (greater than zero means
    ''' rows). GetDescription adds the Description and DescriptionCSS columns. When
    ''' ApplyTargetFilter is True, the session's "RecipientString" is appended verbatim after AND,
    ''' so it must hold a complete SQL condition. Rows are sorted by Category and then title, which
    ''' the grouping in GetShortcutsLI relies on.
    ''' </summary>
    Public Function GetShortcutsDT(ByRef DT As DataTable, ByVal ShortcutGroup As String, Optional ByVal GetDescription As Boolean = False, Optional ByVal ApplyTargetFilter As Boolean = True) As Integer
        Dim SQLStr As String
        If GetDescription Then
            SQLStr = "SELECT tblMainShortcuts.ShortcutID, tblMainShortcuts.ShortcutTitle, tblMainShortcuts.Category, tblMainShortcuts.Description, tblMainShortcuts.ShortcutAction, tblMainShortcuts.URL, tblMainShortcuts.PopupParams, tblMainShortcuts.TagData, tblMainShortcuts.TitleCSS, tblMainShortcuts.CategoryCSS, tblMainShortcuts.DescriptionCSS FROM tblMainShortcutGroupings INNER JOIN tblMainShortcuts ON tblMainShortcutGroupings.ShortcutID = tblMainShortcuts.ShortcutID WHERE tblMainShortcutGroupings.ShortcutGroup=" & SQLQuotes(ShortcutGroup, DBType.DBStringN)
            If ApplyTargetFilter Then SQLStr += " AND " & System.Web.HttpContext.Current.Session("RecipientString")
        Else
            SQLStr = "SELECT tblMainShortcuts.ShortcutID, tblMainShortcuts.ShortcutTitle, tblMainShortcuts.Category, tblMainShortcuts.ShortcutAction, tblMainShortcuts.URL, tblMainShortcuts.PopupParams, tblMainShortcuts.TagData, tblMainShortcuts.TitleCSS, tblMainShortcuts.CategoryCSS FROM tblMainShortcutGroupings INNER JOIN tblMainShortcuts ON tblMainShortcutGroupings.ShortcutID = tblMainShortcuts.ShortcutID WHERE tblMainShortcutGroupings.ShortcutGroup=" & SQLQuotes(ShortcutGroup, DBType.DBStringN)
            If ApplyTargetFilter Then SQLStr += " AND " & System.Web.HttpContext.Current.Session("RecipientString")
        End If
        SQLStr += " ORDER BY tblMainShortcuts.Category, tblMainShortcuts.ShortcutTitle"
        Return ExecSQLDR(SQLStr, DT, 240, False, "")
    End Function
    ''' <summary>
    ''' Single-shortcut form of GetShortcutsDT: same column choice and session filter, keyed by
    ''' ShortcutID, with no ORDER BY.
    ''' </summary>
    Public Function GetShortcutDT(ByRef DT As DataTable, ByVal ShortcutID As Integer, Optional ByVal GetDescription As Boolean = False, Optional ByVal ApplyTargetFilter As Boolean = True) As Integer
        Dim SQLStr As String
        If GetDescription Then
            SQLStr = "SELECT ShortcutID, ShortcutTitle, Category, Description, ShortcutAction, URL, PopupParams, TagData, TitleCSS, CategoryCSS, DescriptionCSS FROM tblMainShortcuts WHERE ShortcutID=" & ShortcutID
            If ApplyTargetFilter Then SQLStr += " AND " & System.Web.HttpContext.Current.Session("RecipientString")
        Else
            SQLStr = "SELECT ShortcutID, ShortcutTitle, Category, ShortcutAction, URL, PopupParams, TagData, TitleCSS, CategoryCSS FROM tblMainShortcuts WHERE ShortcutID=" & ShortcutID
            If ApplyTargetFilter Then SQLStr += " AND " & System.Web.HttpContext.Current.Session("RecipientString")
        End If
        Return ExecSQLDR(SQLStr, DT, 240, False, "")
    End Function
    ''' <summary>
    ''' Rows arrive sorted by Category, so a group header is written only when the category differs
    ''' from the previous row's. A row with an empty category writes no SPAN, but the change still
    ''' closes and reopens the list. With no rows, the result is an empty string.
    ''' </summary>
    Public Function GetShortcutsLI(ByVal ShortcutGroup As String, Optional ByVal ShowDescription As Boolean = False, Optional ByVal ULClass As String = "DskTpItem") As String
        Dim HTML As String, DT As DataTable, CurCategory As String, UL As Boolean, CSS As String, row As DataRow
        HTML = ""
        DT = Nothing
        CurCategory = String.Empty
        ' ShowDescription also controls whether the Description columns are fetched, so the
        ' description branch below only reads columns that were selected.
        If GetShortcutsDT(DT, ShortcutGroup, ShowDescription) > 0 Then
            For Each row In DT.Rows
                ' CurCategory starts empty, so leading rows with no category are joined into one
                ' UL without a header.
                If CurCategory <> NZStr(row("Category"), "") Then
                    If UL Then
                        HTML &= vbCrLf & "</UL>"
                        UL = False
                    End If
                    CurCategory = NZStr(row("Category"), "")
                    If Len(CurCategory) > 0 Then
                        CSS = NZStr(row("CategoryCSS"), "")
                        If Len(CSS) > 0 Then
                            HTML &= vbCrLf & "<SPAN class=""" & CSS & """>" & CurCategory & "</SPAN>"
                        Else
                            HTML &= vbCrLf & "<SPAN>" & CurCategory & "</SPAN>"
                        End If
                    End If
                End If
                If Not UL Then
                    ' An empty ULClass gives a bare <UL>; the default class is DskTpItem.
                    HTML &= vbCrLf & IIf(Len(ULClass) > 0, "<UL class='" & ULClass & "'>", "<UL>")
                    UL = True
                End If
                If ShowDescription Then
                    HTML &= vbCrLf & GenShortcutHTML(row("ShortcutID"), row("ShortcutTitle"), NZStr(row("Description"), ""), row("ShortcutAction"), NZStr(row("URL"), ""), NZStr(row("PopupParams"), ""), NZStr(row("TagData"), ""), NZStr(row("TitleCSS"), ""), NZStr(row("DescriptionCSS"), ""), True, "<LI>", "</LI>")
                Else
                    HTML &= vbCrLf & GenShortcutHTML(row("ShortcutID"), row("ShortcutTitle"), "", row("ShortcutAction"), NZStr(row("URL"), ""), NZStr(row("PopupParams"), ""), NZStr(row("TagData"), ""), NZStr(row("TitleCSS"), ""), "", False, "<LI>", "</LI>")
                End If
            Next
            ' Closes the last open list; UL is False only when no rows were rendered.
            If UL Then HTML &= vbCrLf & "</UL>"
        End If
        DT = Nothing
        row = Nothing
        GetShortcutsLI = HTML
    End Function
    ''' <summary>
    ''' Groups the tasks returned for today through seven days ahead by how many days away their
    ''' EndDate falls; rows with a null Subject are skipped. Last starts at -10000 so that the first
    ''' dated row always opens a group. -9999 marks the "Pending" group for tasks with no EndDate. A
    ''' header is written whenever a row's day differs from the previous row's, so a day that
    ''' reappears after a different one gets a second header.
    ''' </summary>
    Public Function GenTaskList(ByVal TagData As String, ByVal TitleCSS As String) As String
        Dim HTML As String, DT As DataTable, Last As Integer, DayDiff As Integer, ErrMsg As String
        HTML = ""
        DT = Nothing
        ErrMsg = String.Empty
        Last = -10000
        ' Passes the current role and the one-week window; the list is built only when the call
        ' reports more than zero rows, otherwise the fixed "No pending tasks" list is returned.
        If iContact.CtcComms.GetTaskList2(Today, DateAdd(DateInterval.Day, 7, Today), iContact.GetCurrentRoleID, , "C|X", , DT, , , 15, ErrMsg) > 0 Then
            For Each row As DataRow In DT.Rows
                If Not IsDBNull(row("Subject")) Then
                    If Not IsDBNull(row("EndDate")) Then
                        ' .Date removes the time of day, so DayDiff is a whole number of calendar
                        ' days; for example, an EndDate three days ago gives -3 and the header "3
                        ' days overdue".
                        DayDiff = DateDiff(DateInterval.Day, Today, CDate(row("EndDate")).Date)
                        If DayDiff <> Last Then
                            Last = DayDiff
                            Select Case DayDiff
                                Case Is < -1
                                    ' Each header closes the previous UL only when some HTML has
                                    ' already been written, so the first group opens without a
                                    ' stray </UL>.
                                    HTML &= Replace(IIf(Len(HTML) > 0, "</UL>", "") & "<SPAN class='DskTpSubTitle Overdue'>" & Math.Abs(DayDiff) & " days overdue</SPAN><UL class='DskTpTask'>", "\", "/")
                                Case -1
                                    HTML &= Replace(IIf(Len(HTML) > 0, "</UL>", "") & "<SPAN class='DskTpSubTitle Overdue'>1 day overdue</SPAN><UL class='DskTpTask'>", "\", "/")
                                Case 0
                                    HTML &= Replace(IIf(Len(HTML) > 0, "</UL>", "") & "<SPAN class='DskTpSubTitle'>Due today</SPAN><UL class='DskTpTask'>", "\", "/")
                                Case 1
                                    HTML &= Replace(IIf(Len(HTML) > 0, "</UL>", "") & "<SPAN class='DskTpSubTitle'>Due tomorrow</SPAN><UL class='DskTpTask'>", "\", "/")
                                Case Else
                                    HTML &= Replace(IIf(Len(HTML) > 0, "</UL>", "") & "<SPAN class='DskTpSubTitle'>Due " & Format(row("EndDate"), "dddd, d MMM") & "</SPAN><UL class='DskTpTask'>", "\", "/")
                            End Select
                        End If
                        ' The subject is HTML-encoded before GenShortcutHTML inserts it. The
                        ' "prefixapppath" action puts the application path in front of the
                        ' relative TaskDetails URL, and "700|500" becomes a 700 by 500 popup in
                        ' GenPopup.
                        HTML &= GenShortcutHTML(-1, System.Web.HttpUtility.HtmlEncode(CStr(row("Subject"))), "", "prefixapppath", "/iContact/Calendar/TaskDetails.aspx?CID=" & row("ContactID"), "700|500", TagData, TitleCSS, "", False, "<LI>", "</LI>") & vbCrLf
                    Else
                        If Last <> -9999 Then
                            Last = -9999
                            HTML &= Replace(IIf(Len(HTML) > 0, "</UL>", "") & "<SPAN class='DskTpSubTitle'>Pending</SPAN><UL class='DskTpTask'>", "\", "/")
                        End If
                        HTML &= GenShortcutHTML(-1, System.Web.HttpUtility.HtmlEncode(CStr(row("Subject"))), "", "prefixapppath", "/iContact/Calendar/TaskDetails.aspx?CID=" & row("ContactID"), "700|500", TagData, TitleCSS, "", False, "<LI>", "</LI>") & vbCrLf
                    End If
                End If
            Next
            ' Closes the last open group. If every row was skipped, HTML is still empty and
            ' nothing is added, so the result is an empty string, not the "No pending tasks"
            ' message.
            HTML &= IIf(Len(HTML) > 0, "</UL>", "")
        Else
            HTML = "<UL class='DskTpTask'><LI>No pending tasks</LI></UL>"
        End If
        Return HTML
    End Function
    ''' <summary>
    ''' Same grouping scheme as GenTaskList, applied to events by TargetDate. Rows lacking
    ''' TargetDate or Subject are skipped, and there is no undated group. Each item is prefixed with
    ''' its time formatted as "h:mm tt".
    ''' </summary>
    Public Function GenEventList(ByVal TagData As String, ByVal TitleCSS As String) As String
        Dim HTML As String, DT As DataTable, Last As Integer, DayDiff As Integer, ErrMsg As String
        HTML = ""
        DT = Nothing
        ErrMsg = String.Empty
        Last = -10000
        If iContact.CtcComms.GetEventList2(Today, DateAdd(DateInterval.Day, 7, Today), iContact.GetCurrentRoleID, , "C|X", , DT, , , 5, ErrMsg) > 0 Then
            For Each row As DataRow In DT.Rows
                If Not (IsDBNull(row("TargetDate")) Or IsDBNull(row("Subject"))) Then
                    ' Today carries no time of day, while TargetDate may include one; the day
                    ' difference selects the Today, Tomorrow or weekday header.
                    DayDiff = DateDiff(DateInterval.Day, Today, row("TargetDate"))
                    If DayDiff <> Last Then
                        Last = DayDiff
                        Select Case DayDiff
                            Case 0
                                HTML &= Replace(IIf(Len(HTML) > 0, "</UL>", "") & "<SPAN class='DskTpSubTitle Today'>Today</SPAN><UL class='DskTpEvent'>", "\", "/")
                            Case 1
                                HTML &= Replace(IIf(Len(HTML) > 0, "</UL>", "") & "<SPAN class='DskTpSubTitle'>Tomorrow</SPAN><UL class='DskTpEvent'>", "\", "/")
                            Case Else
                                HTML &= Replace(IIf(Len(HTML) > 0, "</UL>", "") & "<SPAN class='DskTpSubTitle'>" & Format(row("TargetDate"), "dddd, d MMM") & "</SPAN><UL class='DskTpEvent'>", "\", "/")
                        End Select
                    End If
                    ' The Prepend argument carries the time SPAN inside the <LI>, so the time
                    ' appears before the link.
                    HTML &= GenShortcutHTML(-1, System.Web.HttpUtility.HtmlEncode(CStr(row("Subject"))), "", "prefixapppath", "/iContact/Calendar/CalendarDetails.aspx?CID=" & row("ContactID"), "700|500", TagData, TitleCSS, "", False, "<LI><SPAN class='DskTpTime'>" & Format(row("TargetDate"), "h:mm tt") & "</SPAN>", "</LI>") & vbCrLf
                End If
            Next
            HTML &= IIf(Len(HTML) > 0, "</UL>", "")
        Else
            HTML = "<UL class='DskTpEvent'><LI>No upcoming events</LI></UL>"
        End If
        Return HTML
    End Function
    ''' <summary>
    ''' Identical to GenEventList except that events are fetched for the role ID returned by
    ''' getCommonCalenderRoleID("RoleID") instead of the current role.
    ''' </summary>
    Public Function GenEventList2(ByVal TagData As String, ByVal TitleCSS As String) As String
        Dim HTML As String, DT As DataTable, Last As Integer, DayDiff As Integer, ErrMsg As String
        HTML = ""
        DT = Nothing
        ErrMsg = String.Empty
        Last = -10000
        'Customisation for Common Calender
        If iContact.CtcComms.GetEventList2(Today, DateAdd(DateInterval.Day, 7, Today), iContact.CtcComms.getCommonCalenderRoleID("RoleID"), , "C|X", , DT, , , 5, ErrMsg) > 0 Then
            For Each row As DataRow In DT.Rows
                If Not (IsDBNull(row("TargetDate")) Or IsDBNull(row("Subject"))) Then
                    DayDiff = DateDiff(DateInterval.Day, Today, row("TargetDate"))
                    If DayDiff <> Last Then
                        Last = DayDiff
                        Select Case DayDiff
                            Case 0
                                HTML &= Replace(IIf(Len(HTML) > 0, "</UL>", "") & "<SPAN class='DskTpSubTitle Today'>Today</SPAN><UL class='DskTpEvent'>", "\", "/")
                            Case 1
                                HTML &= Replace(IIf(Len(HTML) > 0, "</UL>", "") & "<SPAN class='DskTpSubTitle'>Tomorrow</SPAN><UL class='DskTpEvent'>", "\", "/")
                            Case Else
                                HTML &= Replace(IIf(Len(HTML) > 0, "</UL>", "") & "<SPAN class='DskTpSubTitle'>" & Format(row("TargetDate"), "dddd, d MMM") & "</SPAN><UL class='DskTpEvent'>", "\", "/")
                        End Select
                    End If

                    HTML &= GenShortcutHTML(-1, System.Web.HttpUtility.HtmlEncode(CStr(row("Subject"))), "", "prefixapppath", "/iContact/Calendar/CalendarDetails.aspx?CID=" & row("ContactID"), "700|500", TagData, TitleCSS, "", False, "<LI><SPAN class='DskTpTime'>" & Format(row("TargetDate"), "h:mm tt") & "</SPAN>", "</LI>") & vbCrLf
                End If
            Next
            HTML &= IIf(Len(HTML) > 0, "</UL>", "")
        Else
            HTML = "<UL class='DskTpEvent'><LI>No upcoming events</LI></UL>"
        End If
        Return HTML
    End Function
    ''' <summary>
    ''' Prepend and Append wrap the whole result, and every CRLF in the title and description
    ''' becomes &lt;BR&gt;. Titles are inserted unencoded here; the task and event builders encode
    ''' subjects before calling. The DescriptionCSS span is added only when ShowDescription is True.
    ''' </summary>
    Private Function GenShortcutHTML(ByVal ShortcutID As Integer, ByVal ShortcutTitle As String, ByVal Description As String, ByVal ShortcutAction As String, ByVal URL As String, ByVal PopupParams As String, ByVal TagData As String, ByVal TitleCSS As String, ByVal DescriptionCSS As String, Optional ByVal ShowDescription As Boolean = False, Optional ByVal Prepend As String = "<LI>", Optional ByVal Append As String = "</LI>") As String
        Dim HTML As String
        ' "prefixapppath" treats URL as relative to the application. "kbcreate" and "brcreate"
        ' discard URL and point at ParseAction.aspx with the shortcut ID. Any other action keeps
        ' URL as stored.
        Select Case LCase(ShortcutAction)
            Case "prefixapppath"
                ' TrimEnd avoids a double slash: an ApplicationPath of "/" becomes "", and "/App/"
                ' becomes "/App", before the URL is appended.
                URL = System.Web.HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c) & URL
            Case "kbcreate"
                URL = System.Web.HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c) & "/ShortcutMgr/ParseAction.aspx?Shortcut=" & ShortcutID
            Case "brcreate"
                URL = System.Web.HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c) & "/ShortcutMgr/ParseAction.aspx?Shortcut=" & ShortcutID
        End Select

        ' With no URL, the title is rendered as a plain span; a non-empty PopupParams turns the
        ' link into a popup.
        If Len(URL) > 0 Then
            If Len(PopupParams) > 0 Then
                HTML = GenPopup(Replace(ShortcutTitle, vbCrLf, "<BR>"), TitleCSS, URL, PopupParams)
            Else
                HTML = "<A HREF=""" & URL & """ class=""" & TitleCSS & """>" & Replace(ShortcutTitle, vbCrLf, "<BR>") & "</A>"
            End If
        Else
            HTML = "<SPAN class=""" & TitleCSS & """>" & Replace(ShortcutTitle, vbCrLf, "<BR>") & "</SPAN>"
        End If
        If ShowDescription Then HTML &= "<SPAN class=""" & DescriptionCSS & """>" & Replace(Description, vbCrLf, "<BR>") & "</SPAN>"
        GenShortcutHTML = Prepend & HTML & Append
    End Function
    ''' <summary>
    ''' Returns True only when a "kbcreate" shortcut creates an item, with URL set to its edit page.
    ''' Every other path leaves the function's default False and appends to ErrMsg, so earlier text
    ''' is kept. The lookup uses GetShortcutDT's default session filter, so a shortcut hidden by
    ''' that filter is reported as not found.
    ''' </summary>
    Friend Function ParseAction(ByVal ShortcutID As Integer, ByRef URL As String, Optional ByRef ErrMsg As String = "") As Boolean
        Dim DT As DataTable, DR As DataRow, TemplateID As Integer, NewNuggetID As Integer
        DT = Nothing
        If GetShortcutDT(DT, ShortcutID) > 0 Then
            DR = DT.Rows(0)
            Select Case LCase(DR("ShortcutAction"))
                Case "kbcreate"
                    ' TagData holds the template ID; a null or non-positive value falls through to
                    ' the "TemplateID incorrectly specified" message.
                    TemplateID = NZInt(DR("TagData"), -1)
                    If TemplateID > 0 Then
                        ' CreateNuggetFromTemplate may write its own text into ErrMsg; the generic
                        ' message below is appended after it.
                        NewNuggetID = iKnowledgeBase.KBAPI.CreateNuggetFromTemplate(TemplateID, ErrMsg)
                        If NewNuggetID > 0 Then
                            URL = System.Web.HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c) & "/iKB/InfoNugget/NuggetEdit.aspx?tid=" & NewNuggetID
                            ParseAction = True
                        Else
                            ErrMsg &= "ShortcutID " & ShortcutID & " was accessed in an unexpected manner - if this error happens again, please contact support."
                        End If
                    Else
                        ErrMsg &= "ShortcutID " & ShortcutID & " was accessed in an unexpected manner (TemplateID incorrectly specified) - if this error happens again, please contact support."
                    End If
                ' Any other action, "brcreate" included, only appends the unrecognised-action
                ' message.
                Case Else
                    ErrMsg &= "Unrecognised shortcut action for ShortcutID " & ShortcutID & " - please contact support."
            End Select
        Else
            ErrMsg &= "ShortcutID " & ShortcutID & " not found."
        End If
        DT = Nothing
        DR = Nothing
    End Function
    ''' <summary>
    ''' Splits TagData on "|" into a record type (the first part, or "" when empty) and a template
    ''' ID (the second part, or "Default" when null). Because of On Error Resume Next, a TagData
    ''' without "|" makes Tag(1) fail; that assignment is skipped and the caller's TemplateID stays
    ''' unchanged. The result is True either way.
    ''' </summary>
    Private Function ParseBRTag(ByVal TagData As String, ByRef RecType As String, ByRef TemplateID As String) As Boolean
        On Error Resume Next
        Dim Tag() As String
        Tag = Split(TagData, "|")
        RecType = "" : If Len(Tag(0)) > 0 Then RecType = Tag(0)
        TemplateID = NZStr(Tag(1), "Default")
        ParseBRTag = True
    End Function
    ''' <summary>
    ''' PopupData is "width|height|sliders|toolbar|location". Width and height default to 500, and
    ''' each flag is True unless its part is "0". On Error Resume Next skips any part past the end
    ''' of the array, so the initial values remain: "700|500" gives a 700 by 500 popup with all
    ''' three flags True.
    ''' </summary>
    Private Function GenPopup(ByVal Title As String, ByVal TitleCSS As String, ByVal URL As String, ByVal PopupData As String) As String
        On Error Resume Next
        Dim PopupData2() As String, PopupWidth As Integer, PopupHeight As Integer, PopupSliders As Boolean, PopupToolbar As Boolean, PopupLocation As Boolean
        PopupWidth = 500 : PopupHeight = 500 : PopupSliders = True : PopupToolbar = True : PopupLocation = True
        PopupData2 = Split(PopupData, "|")
        PopupWidth = NZInt(PopupData2(0), 500)
        PopupHeight = NZInt(PopupData2(1), 500)
        PopupSliders = IIf(NZInt(PopupData2(2), 1) = 0, False, True)
        PopupToolbar = IIf(NZInt(PopupData2(3), 1) = 0, False, True)
        PopupLocation = IIf(NZInt(PopupData2(4), 1) = 0, False, True)
        ' The first ten characters of the title go as the second argument, and the full title,
        ' already with <BR> in place of line breaks, goes as the third.
        GenPopup = IGWebAppSecure.Main.JSPopupWindowHTML(URL, Mid(Title, 1, 10), Title, PopupWidth, PopupHeight, PopupSliders, PopupToolbar, PopupLocation, True, TitleCSS)
    End Function
End Module
