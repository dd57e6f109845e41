''' <summary>The data layer and modMain through TabDAV.ashx and Redirect1.aspx, and the rules they rest on.</summary>
<Collection("App")>
Public Class DataLayerTests
    Private ReadOnly App As AppFixture

    Public Sub New(App As AppFixture)
        Me.App = App
    End Sub

    <Fact>
    Public Sub TabDAVRedirectsAKnownModuleItemAndReportsAnUnknownOne()
        ' A quote in RootID checks that SQLQuotes quotes text instead of breaking the statement.
        App.Scalar("INSERT INTO tblFM2EXTModule (RootID, ID, URLPath) VALUES (@r, @i, @u)", "@r", "O'Brien", "@i", "7", "@u", "Docs/Item7.aspx")
        Dim s = App.NewClient()
        Dim r = s.Get("BCMain/TabDAV.ashx?RootID=" & Uri.EscapeDataString("O'Brien") & "&ID=7")
        ' 302 Found means the pair matched a row and the handler redirected instead of writing a
        ' page.
        Assert.Equal(Net.HttpStatusCode.Found, r.StatusCode)
        ' Location ends with the stored relative URLPath under the application's root path, so the
        ' handler puts that root in front of the stored path.
        Assert.EndsWith("/SyveVex/Docs/Item7.aspx", r.Headers.Location.ToString())
        ' No row has RootID "Nobody", so the body is the generic message and not a redirect.
        r = s.Get("BCMain/TabDAV.ashx?RootID=Nobody&ID=1")
        Assert.Equal("An error occurred - please check with your administrator", s.LastBody)
    End Sub

    <Fact>
    Public Sub Redirect1FollowsAStoredGuidAndShowsWhyItCannot()
        Dim g = Guid.NewGuid()
        App.Scalar("INSERT INTO tblMainRedirect (RGUID, RedirectURL) VALUES (@g, N'../AnnoucePanel.aspx?From=Redirect')", "@g", g)
        Dim s = App.SignedIn()
        Dim r = s.Get("Redirect1.aspx?RGUID=" & g.ToString())
        Assert.Equal(Net.HttpStatusCode.Found, r.StatusCode)
        Assert.Contains("AnnoucePanel.aspx?From=Redirect", r.Headers.Location.ToString())
        ' A freshly made GUID has no row, so the page renders and lblMsg starts with "ERR:"
        ' followed by some text.
        s.Get("Redirect1.aspx?RGUID=" & Guid.NewGuid().ToString())
        Assert.Matches("id=""lblMsg""[^>]*>ERR:[^<]+<", s.LastBody)
        ' With no RGUID in the query, the message ends straight after the colon because the id it
        ' would print is empty.
        s.Get("Redirect1.aspx")
        Assert.Contains("Error redirecting RGUID:<", s.LastBody)
    End Sub

    <Fact>
    Public Sub AFailingStatementIsLoggedAndGivesNoResult()
        Dim g = Guid.NewGuid()
        ' The log count is read before the table is dropped, and the final query uses it as its
        ' lower bound.
        Dim Before = CInt(App.Scalar("SELECT COUNT(*) FROM tblMainLogs"))
        App.Scalar("DROP TABLE tblMainRedirect")
        Try
            Dim s = App.SignedIn()
            s.Get("Redirect1.aspx?RGUID=" & g.ToString())
            Assert.Contains("Error redirecting RGUID:" & g.ToString(), s.LastBody)
        Finally
            ' The table is rebuilt in Finally, even when the assertion fails, so the other tests
            ' sharing this database still find it.
            App.Scalar("CREATE TABLE tblMainRedirect (RGUID uniqueidentifier PRIMARY KEY, RedirectURL nvarchar(max) NULL, ExpiresOn datetime NULL, LoginID int NULL)")
        End Try
        ' Exactly one new row with severity 15 or more mentions the table, so the failed statement
        ' was logged once.
        Assert.Equal(1, CInt(App.Scalar("SELECT COUNT(*) FROM tblMainLogs WHERE LogID > @n AND NotifySeverityLvl >= 15 AND Details LIKE N'%tblMainRedirect%'", "@n", Before)))
    End Sub

    <Fact>
    Public Sub SQLQuotesQuotesTextAndRefusesNonNumbersForNumericTypes()
        ' DBStringN doubles the embedded quote and adds the N prefix: O'Brien becomes N'O''Brien'.
        Assert.Equal("N'O''Brien'", SyveVex.modData.SQLQuotes("O'Brien", SyveVex.modData.DBType.DBStringN))
        ' The semicolon is dropped and not quoted: "a; b" comes back as 'a b'.
        Assert.Equal("'a b'", SyveVex.modData.SQLQuotes("a; b", SyveVex.modData.DBType.DBString))
        Assert.Equal("''", SyveVex.modData.SQLQuotes("", SyveVex.modData.DBType.DBString))
        Assert.Equal("42", SyveVex.modData.SQLQuotes("42", SyveVex.modData.DBType.DBInt))
        ' For a numeric type, text that is not a number becomes NULL; it is not quoted.
        Assert.Equal("NULL", SyveVex.modData.SQLQuotes("1; DROP TABLE tblMainLogs", SyveVex.modData.DBType.DBInt))
        ' "1''5" is not a number either, so it also gives NULL.
        Assert.Equal("NULL", SyveVex.modData.SQLQuotes("1''5", SyveVex.modData.DBType.DBInt))
        ' Text that holds a doubled quote is quoted all the same; an n before a quote stays, and N text keeps its prefix.
        Assert.Equal("N'it''''s Ann''s'", SyveVex.modData.SQLQuotes("it''s Ann's", SyveVex.modData.DBType.DBStringN))
        Assert.Equal("'don''t'", SyveVex.modData.SQLQuotes("don't", SyveVex.modData.DBType.DBString))
        Assert.Equal("N'DON''T'", SyveVex.modData.SQLQuotes("DON'T", SyveVex.modData.DBType.DBStringN))
    End Sub
End Class
