' Builds a user's home desktop page. On first load it stores the current person's contact id in
' ViewState and writes a welcome line with the time of day and the time since the last login. It
' then fills the sales and project status lists and the shortcuts, events and tasks panels, and
' marks event days on the calendar, hiding any panel the user cannot see or open. On postback only
' the "ReloadSchd" or "ReloadTasks" event targets rebuild anything. The product type, read from a
' lookup table on every call, chooses between two calendar pages and two event-list generators.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports IGWebAppSecure.Main
Imports iContact
Public Class Desktop
    Inherits System.Web.UI.Page
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim eMsg As String = String.Empty
        'Put user code to initialize the page here
        If Not IsPostBack Then
            ' This must run before GenWelcome, which reads the id back from ViewState to build its
            ' links; eMsg is filled but not inspected.
            ViewState("PID") = EnsureCurrentPersonRoleContact("Default", eMsg)
            GenWelcome()
            litRandomShard.Text = GetRandomShard()
            ' The button's visibility decides whether the list is built at all; otherwise the
            ' whole container is hidden. The Boolean passed to GenStatusCount is the only
            ' difference between the sales and project lists.
            If rlbtnSales.Visible Then
                litSales.Text = "<UL class='DskTpItem'>" & GenStatusCount(True) & "</UL>"
            Else
                divSales.Visible = False
            End If
            If rlbtnProjs.Visible Then
                litPrj.Text = "<UL class='DskTpItem'>" & GenStatusCount(False) & "</UL>"
            Else
                divProjects.Visible = False
            End If
            Dim sLink As String = GetShortcutsLI("Desktop", False, "DskTpItem")
            ' An empty shortcuts string is replaced by a one-item list, so the panel never renders
            ' blank.
            If Len(sLink) = 0 Then
                sLink = "<UL class='DskTpItem'><LI><SPAN class=""noshortcut"">You have no shortcuts.</SPAN></LI></UL>"
            End If
            litShortcuts.Text = sLink
            RefreshContacts()
            RefreshEvents()
            RefreshTasks()
        Else
            ' __EventTarget names the control or script target that raised the postback. Any
            ' target other than these two leaves the page as restored from ViewState. ReloadTasks
            ' also redraws the calendar dates.
            Select Case Request("__EventTarget")
                Case "ReloadSchd"
                    RefreshEvents()
                Case "ReloadTasks"
                    RefreshTasks()
                    RefreshCal()

            End Select
        End If
    End Sub
    Private Sub GenWelcome()
        ' Any failing call below is skipped silently, so the welcome text can still be written
        ' with whatever values were obtained.
        On Error Resume Next

        Dim blnHasAccess As Boolean = CheckMyAccess("/iContact/Contacts/ContactViewer.aspx", True)
        Dim PID As Integer
        Dim sLastLogin As String = LastLogin()
        ' Falls back to 0 when ViewState holds no id.
        PID = NZInt(ViewState("PID"), 0)
        Dim sName As String
        If blnHasAccess Then
            sName = JSPopupWindowHTML("iContact/Contacts/ContactViewer.aspx?PID=" & PID, "EditMe", GetCurrentDispName(), 915, 600, True, True, False, True, "EditNameLink")
            ' An empty LastLogin result means no earlier session with a recorded logout was found,
            ' so a prompt to confirm contact details replaces the last-login text.
            If Len(sLastLogin) = 0 Then
                sLastLogin = "This is your first login, please " & JSPopupWindowHTML("iContact/Contacts/ContactViewer.aspx?PID=" & PID, "EditMe", "click here", 915, 600, True, True, False, True, "EditNameLink") & " to confirm your contact details."
            End If
        Else
            sName = GetCurrentDispName()
        End If
        litWelcome.Text = "Good " & TimeOfDay() & " <SPAN class='Username'>" & sName & "</SPAN>. "
        litLastLogin.Text = sLastLogin
    End Sub

    Private Sub MyCalendar_OnDateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MyCalendar.OnDateChanged
        ' Both branches redirect the browser through client script with the selected date in the
        ' query string; only the target page differs.
        If GetProductType() = "Genesis" Then
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "directCal", "<script>window.location='iContact/Calendar/CalendarCommonW.aspx?Date=" & MyCalendar.xSelectedDate & "'</script>")
        Else
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "directCal", "<script>window.location='iContact/Calendar/CalendarW.aspx?Date=" & MyCalendar.xSelectedDate & "'</script>")
        End If

    End Sub
    Private Sub RefreshContacts()
        If Not rlbtnContacts.Visible Then
            iFRMContacts.Visible = False
            divContacts.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' The Genesis product checks access to CalendarCommon and uses GenEventList2, while other
    ''' products check Calendar.aspx and use GenEventList. RefreshCal runs before the list is built.
    ''' </summary>
    Private Sub RefreshEvents()
        If GetProductType() = "Genesis" Then
            If CheckMyAccess("/iContact/Calendar/CalendarCommon.aspx", True) Then
                RefreshCal()
                litEvents.Text = GenEventList2("", "")
            Else
                divCalendar.Visible = False
                divEvent.Visible = False
            End If

        Else
            If CheckMyAccess("/iContact/Calendar/Calendar.aspx", True) Then
                RefreshCal()
                litEvents.Text = GenEventList("", "")
            Else
                divCalendar.Visible = False
                divEvent.Visible = False
            End If
        End If

    End Sub
    ''' <summary>
    ''' Loads events with status "P", excluding "X", from one month before today to one month after,
    ''' capped at 500 rows. For every day each event spans, it appends a highlighted date to SDRush.
    ''' Genesis queries by the common calendar role id and other products by the current role id.
    ''' </summary>
    Private Sub RefreshCal()
        Dim dt As New DataTable
        Dim dtTargetDateTime As Date
        Dim dtEndDateTime As Date
        Dim sLastKey As String = String.Empty
        Dim dtDate As Date
        Dim nRange As Integer
        Dim sCategory As String
        Dim ssdX As PeterBlum.PetersDatePackage.SpecialSingleDate
        If GetProductType() = "Genesis" Then
            Dim dtStartDate As Date = DateAdd(DateInterval.Month, -1, Today)
            Dim dtEndDate As Date = DateAdd(DateInterval.Month, 1, Today)
            Dim nEmpID As Integer = iContact.CtcComms.getCommonCalenderRoleID("RoleID")
            Dim sStatus As String = "P"
            Dim sHideStatus As String = "X"
            Dim sColumns As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus"
            Dim sDateSort As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)"
            Dim nMaxResult As Integer = 500
            Dim eMsg As String = ""
            CtcComms.GetEventList2(dtStartDate, dtEndDate, nEmpID, sStatus, sHideStatus, Nothing, dt, sColumns, sDateSort, nMaxResult, eMsg)
        Else
            Dim dtStartDate As Date = DateAdd(DateInterval.Month, -1, Today)
            Dim dtEndDate As Date = DateAdd(DateInterval.Month, 1, Today)
            Dim nEmpID As Integer = iContact.GetCurrentRoleID
            Dim sStatus As String = "P"
            Dim sHideStatus As String = "X"
            Dim sColumns As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus"
            Dim sDateSort As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)"
            Dim nMaxResult As Integer = 500
            Dim eMsg As String = ""
            CtcComms.GetEventList2(dtStartDate, dtEndDate, nEmpID, sStatus, sHideStatus, Nothing, dt, sColumns, sDateSort, nMaxResult, eMsg)
        End If

        For r As Integer = 0 To dt.Rows.Count - 1
            ' A missing target or end date counts as today. Formatting to "d MMM yyyy" and
            ' assigning back to a Date drops the time of day, so DateDiff counts whole calendar
            ' days. For example, an event from 3 May 10:00 to 5 May 09:00 gives nRange 2 and marks
            ' 3, 4 and 5 May. If the end date is before the target date, nRange is negative and no
            ' day is marked.
            dtTargetDateTime = NZDate(dt.Rows(r)("TargetDate"), Today)
            dtTargetDateTime = Format(dtTargetDateTime, "d MMM yyyy")
            dtEndDateTime = NZDate(dt.Rows(r)("EndDate"), Today)
            dtEndDateTime = Format(dtEndDateTime, "d MMM yyyy")

            nRange = NZInt(DateDiff(DateInterval.Day, dtTargetDateTime, dtEndDateTime), 0)
            For n As Integer = 0 To nRange
                dtDate = DateAdd(DateInterval.Day, n, dtTargetDateTime)

                ' Today's date gets its own category so that it is styled apart from other
                ' occupied days.
                If dtDate = Today Then
                    sCategory = "SD_TodayOccupied"
                Else
                    sCategory = "SD_OCCUPIED"
                End If

                ssdX = New PeterBlum.PetersDatePackage.SpecialSingleDate(dtDate, PeterBlum.PetersDatePackage.SelectableState.Default, "Events", sCategory, "CSCCalendar", "")
                SDRush.xDates.Add(ssdX)

            Next
        Next
    End Sub
    Private Sub RefreshTasks()
        If GetProductType() = "Genesis" Then
            If CheckMyAccess("/iContact/Calendar/CalendarCommon.aspx", True) Then
                litTasks.Text = GenTaskList("", "")
            Else
                divTask.Visible = False
            End If
        Else
            If CheckMyAccess("/iContact/Calendar/Calendar.aspx", True) Then
                litTasks.Text = GenTaskList("", "")
            Else
                divTask.Visible = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Uses the server clock. Hours 0–11 give Morning, 12–17 Afternoon and 18–23 Evening; for
    ''' example, 17:30 gives Afternoon.
    ''' </summary>
    Private Function TimeOfDay() As String
        Dim nHr As Integer = Hour(Now())

        If nHr < 12 Then
            Return "Morning"
        ElseIf nHr < 18 Then
            Return "Afternoon"
        Else
            Return "Evening"
        End If

    End Function
    ''' <summary>
    ''' Returns text such as "You last logged in 2 days,3 hours ago", or an empty string when there
    ''' is no earlier completed session.
    ''' </summary>
    Private Function LastLogin() As String
        Dim xMinutes As Int16
        Dim xHours As Int16
        Dim xDays As Int16
        Dim xWeeks As Int16
        Dim xMonths As Int16
        Dim xYears As Int16
        Dim dCurr As Date

        Dim s As String = ""

        ' dtLast is the latest login that has a logout recorded. dtNow is the latest login of any
        ' kind, so the gap is measured between the previous completed session and the newest one.
        Dim dtLast As Date = NZDate(ExecSQLScalar("SELECT Top 1 LogInDate FROM tblSecSessions WHERE LoginID = " & GetCurrentLoginID() & " AND NOT LogOutDate IS NULL ORDER BY LogInDate DESC, LogOutDate DESC", 240, False, ""), Date.MinValue)
        Dim dtNow As Date = NZDate(ExecSQLScalar("SELECT Top 1 LogInDate FROM tblSecSessions WHERE LoginID = " & GetCurrentLoginID() & " ORDER BY LogInDate DESC, LogOutDate DESC", 240, False, ""), Date.MinValue)
        ' A Date compared with Nothing tests against Date.MinValue, which is the NZDate default,
        ' so this branch runs only when a completed session was found.
        If dtLast <> Nothing Then

            dCurr = dtLast
            'Calculation
            xYears = DateDiff(DateInterval.Year, dCurr, dtNow)
            If DateAdd(DateInterval.Year, xYears, dCurr) > dtNow Then xYears -= 1S
            dCurr = DateAdd(DateInterval.Year, xYears, dCurr)
            s = IIf(xYears > 0, CStr(xYears) & " year" & IIf(xYears = 1, "", "s") & ",", "")

            xMonths = DateDiff(DateInterval.Month, dCurr, dtNow)
            If DateAdd(DateInterval.Month, xMonths, dCurr) > dtNow Then xMonths -= 1S

            dCurr = DateAdd(DateInterval.Month, xMonths, dCurr)
            s = s & IIf(xMonths > 0, CStr(xMonths) & " month" & IIf(xMonths = 1, "", "s") & ",", "")

            xWeeks = DateDiff(DateInterval.WeekOfYear, dCurr, dtNow)
            If DateAdd(DateInterval.WeekOfYear, xWeeks, dCurr) > dtNow Then xWeeks -= 1S
            dCurr = DateAdd(DateInterval.WeekOfYear, xWeeks, dCurr)
            s = s & IIf(xWeeks > 0, CStr(xWeeks) & " week" & IIf(xWeeks = 1, "", "s") & ",", "")

            xDays = DateDiff(DateInterval.Day, dCurr, dtNow)
            If DateAdd(DateInterval.Day, xDays, dCurr) > dtNow Then xDays -= 1S
            dCurr = DateAdd(DateInterval.Day, xDays, dCurr)
            s = s & IIf(xDays > 0, CStr(xDays) & " day" & IIf(xDays = 1, "", "s") & ",", "")

            xHours = DateDiff(DateInterval.Hour, dCurr, dtNow)
            If DateAdd(DateInterval.Hour, xHours, dCurr) > dtNow Then xHours -= 1S
            dCurr = DateAdd(DateInterval.Hour, xHours, dCurr)
            s = s & IIf(xHours > 0, CStr(xHours) & " hour" & IIf(xHours = 1, "", "s") & ",", "")

            xMinutes = DateDiff(DateInterval.Minute, dCurr, dtNow)
            If DateAdd(DateInterval.Minute, xMinutes, dCurr) > dtNow Then xMinutes -= 1S
            s = s & IIf(xMinutes > 0, CStr(xMinutes) & " minute" & IIf(xMinutes = 1, "", "s") & ",", "")

            ' Strips the trailing comma; Math.Max keeps Left from receiving a negative length when
            ' no unit was above zero.
            s = "You last logged in " & Left(s, Math.Max(Len(s) - 1, 0)) & " ago"
        End If
        Return s

    End Function
    ''' <summary>
    ''' Reads the ProductType application setting on every call and returns an empty string when the
    ''' row or value is missing, so callers then take the non-Genesis branch.
    ''' </summary>
    Private Function GetProductType() As String
        Dim sSQL As String = "SELECT TOP(1) Description FROM tblCtcLookup WHERE LookupCat = 'AppSettings' AND LookupKey = 'ProductType'"
        Return NZStr(ExecSQLScalar(sSQL, 240, False, ""), "")
    End Function
End Class
