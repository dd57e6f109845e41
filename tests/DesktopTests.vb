''' <summary>Desktop.aspx and ShortcutMgr/ParseAction.aspx with the suite stand-ins.</summary>
<Collection("App")>
Public Class DesktopTests
    ''' <summary>
    ''' The fixture comes from the "App" collection, so these tests share its database with the
    ''' other classes in that collection.
    ''' </summary>
    Private ReadOnly App As AppFixture

    Public Sub New(App As AppFixture)
        Me.App = App
    End Sub

    ''' <summary>
    ''' Adds a login whose display name is "Disp " plus the name, and returns its identity.
    ''' SCOPE_IDENTITY is numeric, so CInt turns it into an Integer.
    ''' </summary>
    Private Function NewLogin(Name As String) As Integer
        Return CInt(App.Scalar("INSERT INTO tblSecLogins (LoginName, DispName) VALUES (@n, @d); SELECT SCOPE_IDENTITY()", "@n", Name, "@d", "Disp " & Name))
    End Function

    <Fact>
    Public Sub DesktopShowsTheLoginsDayAndReloadsItsLists()
        Dim ID = NewLogin("desk1")
        Dim s = App.SignedIn("desk1")
        s.Get("Desktop.aspx")
        ' The greeting word depends on the time of day, so all three are allowed. The display name
        ' links to ContactViewer with a numeric PID.
        Assert.Matches("Good (Morning|Afternoon|Evening) <SPAN class='Username'><a [^>]*ContactViewer.aspx\?PID=\d+[^>]*>Disp desk1</a>", s.LastBody)
        ' desk1 has no earlier session row yet, so the page reports a first login.
        Assert.Contains("This is your first login", s.LastBody)
        Assert.Contains("<li>No pending sales</li>", s.LastBody)
        Assert.Contains("<li>No ongoing projects</li>", s.LastBody)
        Assert.Contains("You have no shortcuts.", s.LastBody)
        Assert.Contains("No upcoming events", s.LastBody)
        Assert.Contains("No pending tasks", s.LastBody)

        ' The first visit made the login's person and role; now give it a day to show.
        Dim Role = CInt(App.Scalar("SELECT R.RoleID FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON P.PersonID=R.PersonID WHERE P.LoginID=@l", "@l", ID))
        ' The session ended three days and one minute ago; the extra minute keeps the gap beyond
        ' three whole days.
        App.Scalar("INSERT INTO tblSecSessions (LoginID, SessionID, LogInDate, LogOutDate) VALUES (@l, N'old', @d, @d)", "@l", ID, "@d", Now.AddDays(-3).AddMinutes(-1))
        ' A stage's Description is the label shown in the summary, so projects in Q1 count under
        ' "Quoting".
        App.Scalar("INSERT INTO tblPJTProjectStages (ItemKey, Description, DispOrder) VALUES (N'Q1', N'Quoting', 0), (N'B1', N'Building', 5)")
        ' a, b and d sit in stage Q1 and c in B1. Only a, b and c get desk1's role below.
        App.Scalar("INSERT INTO tblPJTProjects (ProjectName, Sts) VALUES (N'a', N'Q1'), (N'b', N'Q1'), (N'c', N'B1'), (N'd', N'Q1')")
        ' The login is no sales and projects admin: only its own projects count, not d.
        App.Scalar("INSERT INTO tblPJTProjectMembers (ProjectID, RoleID) SELECT ProjectID, @r FROM tblPJTProjects WHERE ProjectName IN (N'a', N'b', N'c')", "@r", Role)
        Dim SC = CInt(App.Scalar("INSERT INTO tblMainShortcuts (ShortcutTitle, Category, ShortcutAction, URL, Target) VALUES (N'Open Docs', N'Documents', N'prefixapppath', N'/Docs/Index.aspx', N'|desk1|'); SELECT SCOPE_IDENTITY()"))
        ' The "Desktop" grouping is what places the shortcut on this page.
        App.Scalar("INSERT INTO tblMainShortcutGroupings (ShortcutGroup, ShortcutID) VALUES (N'Desktop', @i)", "@i", SC)
        App.Scalar("INSERT INTO tblMainRandomShard (RandomShard, Target) VALUES (N'Measure twice, cut once.', N'|desk1|')")
        App.Scalar("INSERT INTO tblCtcContact (RoleID, ContactType, Subject, TargetDate, EndDate) VALUES (@r, N'E', N'Team meeting', @d, @d)", "@r", Role, "@d", Today.AddDays(2))
        ' Type T is a task due tomorrow, which shows as "Due tomorrow".
        App.Scalar("INSERT INTO tblCtcContact (RoleID, ContactType, Subject, EndDate) VALUES (@r, N'T', N'Send report', @d)", "@r", Role, "@d", Today.AddDays(1))
        s.Get("Desktop.aspx")
        Assert.Contains("You last logged in 3 days ago", s.LastBody)
        Assert.Contains("Measure twice, cut once.", s.LastBody)
        ' The counts fit a and b (Q1) as "Quoting: 2" and "Sales total: 2", with c (B1) as the
        ' only project. d is left out because desk1 is not a member of it.
        Assert.Contains("<li>Quoting: 2</li>", s.LastBody)
        Assert.Contains("<li>Sales total: 2</li>", s.LastBody)
        Assert.Contains("<li>Projects total: 1</li>", s.LastBody)
        Assert.Matches("<SPAN>Documents</SPAN>\s*<UL class='DskTpItem'>\s*<LI>.*Open Docs", s.LastBody)
        Assert.Contains("Team meeting", s.LastBody)
        Assert.Contains("Due tomorrow", s.LastBody)
        Assert.Contains(Today.AddDays(2).ToString("yyyyMMdd"), s.LastBody)

        ' These rows are added after the last render, so they appear only once the matching list
        ' is reloaded.
        App.Scalar("INSERT INTO tblCtcContact (RoleID, ContactType, Subject, TargetDate, EndDate) VALUES (@r, N'E', N'Site visit', @d, @d)", "@r", Role, "@d", Today.AddDays(3))
        App.Scalar("INSERT INTO tblCtcContact (RoleID, ContactType, Subject, EndDate) VALUES (@r, N'T', N'File taxes', @d)", "@r", Role, "@d", Today)
        ' Headed by calendar days: due yesterday at 17:00 is one day overdue.
        App.Scalar("INSERT INTO tblCtcContact (RoleID, ContactType, Subject, EndDate) VALUES (@r, N'T', N'Pay rent', @d), (@r, N'T', N'Call bank', @e)", "@r", Role, "@d", Today.AddDays(-2).AddHours(17), "@e", Today.AddDays(-1).AddHours(17))
        s.PostBack(New Dictionary(Of String, String) From {{"__EVENTTARGET", "ReloadSchd"}, {"__EVENTARGUMENT", ""}})
        Assert.Contains("Site visit", s.LastBody)
        Assert.DoesNotContain("File taxes", s.LastBody)
        s.PostBack(New Dictionary(Of String, String) From {{"__EVENTTARGET", "ReloadTasks"}, {"__EVENTARGUMENT", ""}})
        ' Oldest first, headed by calendar days. Pay rent, due two days ago at 17:00, is "2 days
        ' overdue"; Call bank is "1 day overdue"; File taxes, due today, is "Due today".
        Assert.Matches("(?s)>2 days overdue<.*Pay rent.*>1 day overdue<.*Call bank.*>Due today<.*File taxes", s.LastBody)

        ' Choosing a date sends the browser to the calendar of the product type.
        s.PostBack(New Dictionary(Of String, String) From {{"__EVENTTARGET", "MyCalendar"}, {"__EVENTARGUMENT", "D" & Today.AddDays(2).ToString("yyyyMMdd")}})
        ' The postback answers with a script that sets window.location to the calendar page with
        ' the chosen date.
        Assert.Contains("window.location='iContact/Calendar/CalendarW.aspx?Date=", s.LastBody)
    End Sub

    <Fact>
    Public Sub DesktopHidesWhatTheLoginMayNotOpen()
        NewLogin("desk2")
        ' desk2 is never added to this group, so every page restricted to it is closed to desk2.
        Dim G = CInt(App.Scalar("INSERT INTO tblSecGroups (GroupName) VALUES (N'Desk Managers'); SELECT SCOPE_IDENTITY()"))
        ' Sales, Calendar, Contacts and ContactViewer are restricted; the projects page is not.
        For Each p In {"/iPJT/Sales.aspx", "/iContact/Calendar/Calendar.aspx", "/iContact/Contacts/Contacts.aspx", "/iContact/Contacts/ContactViewer.aspx"}
            App.Scalar("INSERT INTO tblSecPageAccess (PagePath, GroupID) VALUES (@p, @g)", "@p", p, "@g", G)
        Next
        Dim s = App.SignedIn("desk2")
        Try
            s.Get("Desktop.aspx")
        Finally
            ' The restrictions are removed in Finally, before any assertion, so later tests in the
            ' shared database are not affected.
            App.Scalar("DELETE FROM tblSecPageAccess WHERE GroupID=@g", "@g", G)
        End Try
        Assert.Contains("<SPAN class='Username'>Disp desk2</SPAN>", s.LastBody)
        ' Each section tied to a restricted page is left out of the markup entirely, not just
        ' hidden.
        For Each Hidden In {"divSales", "divCalendar", "divEvent", "divTask", "divContacts", "iFRMContacts"}
            Assert.DoesNotContain("id=""" & Hidden & """", s.LastBody)
        Next
        ' The projects section stays because none of its pages were restricted.
        Assert.Contains("id=""divProjects""", s.LastBody)
    End Sub

    <Fact>
    Public Sub ParseActionCreatesANuggetOrSaysWhyNot()
        Dim T = CInt(App.Scalar("INSERT INTO tblKBNuggetTemplates (Title, Content) VALUES (N'Meeting notes', N'Agenda'); SELECT SCOPE_IDENTITY()"))
        ' TagData carries the template's ID as text, which kbcreate reads to choose the template.
        Dim KB = CInt(App.Scalar("INSERT INTO tblMainShortcuts (ShortcutTitle, ShortcutAction, TagData) VALUES (N'New notes', N'kbcreate', @t); SELECT SCOPE_IDENTITY()", "@t", CStr(T)))
        Dim BR = CInt(App.Scalar("INSERT INTO tblMainShortcuts (ShortcutTitle, ShortcutAction) VALUES (N'New branch', N'brcreate'); SELECT SCOPE_IDENTITY()"))
        Dim s = App.SignedIn()
        Dim r = s.Get("ShortcutMgr/ParseAction.aspx?Shortcut=" & KB)
        ' The new nugget carries the template's ID and takes its Title from the template.
        Dim Nugget = CInt(App.Scalar("SELECT MAX(NuggetID) FROM tblKBNuggets WHERE TemplateID=@t AND Title=N'Meeting notes'", "@t", T))
        Assert.Equal(Net.HttpStatusCode.Found, r.StatusCode)
        ' The redirect goes to the nugget editor with the new NuggetID as tid.
        Assert.EndsWith("/SyveVex/iKB/InfoNugget/NuggetEdit.aspx?tid=" & Nugget, r.Headers.Location.ToString())
        s.Get("ShortcutMgr/ParseAction.aspx?Shortcut=" & BR)
        Assert.Contains("Unrecognised shortcut action for ShortcutID " & BR, s.LastBody)
        ' No shortcut is inserted with this ID, so the page reports it as not found.
        s.Get("ShortcutMgr/ParseAction.aspx?Shortcut=999999")
        Assert.Contains("ShortcutID 999999 not found.", s.LastBody)
    End Sub
End Class
