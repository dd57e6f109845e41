Imports System.Text.RegularExpressions

''' <summary>The web parts and JSON handlers under BCMain/, with modJSON, modWebPart, modCacheHelper and the event service.</summary>
<Collection("App")>
Public Class WebPartTests
    ''' <summary>
    ''' Fixture shared by the "App" collection: tests write rows into its database through
    ''' App.Scalar and get clients from it, either signed in or not.
    ''' </summary>
    Private ReadOnly App As AppFixture

    Public Sub New(App As AppFixture)
        Me.App = App
    End Sub

    ''' <summary>
    ''' Sends a GET through the session, which records LastUrl and LastBody, and returns the body.
    ''' The status code is dropped, so callers check only the JSON text. Redirects are not followed,
    ''' because the session's handler turns them off.
    ''' </summary>
    Private Shared Function J(s As WebClientSession, Url As String) As String
        s.Get(Url)
        Return s.LastBody
    End Function

    ''' <summary>
    ''' Reads one value out of JSON text with a regex instead of a parser. It skips an optional
    ''' opening quote after "Name": and stops at the next quote, comma or brace. For
    ''' {"RequestID":"ab12","x":1} it returns ab12, and for "RetVal":7} it returns 7. If the name is
    ''' absent it returns an empty string.
    ''' </summary>
    Private Shared Function Grab(Json As String, Name As String) As String
        Return Regex.Match(Json, """" & Name & """:""?([^"",}]*)").Groups(1).Value
    End Function

    ''' <summary>
    ''' Stores Sql as a new web part's PartSQL, so the client URL carries only WebPartID. More is
    ''' appended after it to supply token values, so "&amp;n=5" gives
    ''' JSONDB.ashx?WebPartID=&lt;guid&gt;&amp;n=5.
    ''' </summary>
    Private Function Db(s As WebClientSession, Sql As String, Optional More As String = "") As String
        Return J(s, Part(App, "BCMain/JSONDB.ashx?PartSQL=" & Q(Sql)) & More)
    End Function

    ''' <summary>
    ''' Covers how JSONDB turns each shape of result into RetVal, RetMsg and RetData, plus its token
    ''' and sign-in rules.
    ''' </summary>
    <Fact>
    Public Sub JSONDBAnswersEachResultShape()
        Dim s = App.SignedIn()
        ' The WHERE 1=0 makes the UPDATE return no result set and change no rows, and the reply
        ' then carries RetData 0.
        Assert.Equal("{""RetVal"":0,""RetMsg"":"""",""RetData"":0}", Db(s, "UPDATE tblMainLookup SET Description=N'x' WHERE 1=0"))
        ' A Success column maps in reverse to RetVal: 1 gives 0 here and 0 gives 1 on the next
        ' line. RetMsg is passed through unchanged.
        Assert.Equal("{""RetVal"":0,""RetMsg"":""done"",""RetData"":""""}", Db(s, "SELECT 1 AS Success, N'done' AS RetMsg"))
        Assert.Equal("{""RetVal"":1,""RetMsg"":""no"",""RetData"":""""}", Db(s, "SELECT 0 AS Success, N'no' AS RetMsg"))
        ' A RetVal column is copied as it stands, and a RetData column fills RetData.
        Assert.Equal("{""RetVal"":42,""RetMsg"":""m"",""RetData"":""""}", Db(s, "SELECT 42 AS RetVal, N'm' AS RetMsg"))
        Assert.Equal("{""RetVal"":43,""RetMsg"":""m"",""RetData"":""d""}", Db(s, "SELECT 43 AS RetVal, N'm' AS RetMsg, N'd' AS RetData"))
        ' Tokens: the request's value quoted by the token's type, the login from the session; a quote stays text.
        Assert.Equal("{""RetVal"":0,""RetMsg"":"""",""RetData"":{""Tbl"":{""Name"":""Table"",""Cols"":[""N"",""T"",""L""],""Rows"":[{""N"":5,""T"":""O\u0027Brien"",""L"":1}]}}}",
                     Db(s, "SELECT {{n|int}} AS N, {{t}} AS T, {{@@LoginID}} AS L", "&n=5&t=" & Q("O'Brien")))
        ' A single result set with several rows comes back as one table under "Rows".
        Assert.Contains("""Rows"":[{""X"":1},{""X"":2}]", Db(s, "SELECT 1 AS X UNION SELECT 2"))
        ' Two result sets come back as "Tbls", named Table and Table1 in order.
        Assert.Contains("""Tbls"":[{""Name"":""Table"",""Cols"":[""A""],""Rows"":[{""A"":1}]},{""Name"":""Table1"",""Cols"":[""B""]", Db(s, "SELECT 1 AS A; SELECT 2 AS B"))
        ' A token with no value in the request gives 10004, while SQL that fails to run gives
        ' 10003. Both use the same message.
        Assert.Equal("{""RetVal"":10004,""RetMsg"":""Invalid query format."",""RetData"":""""}", Db(s, "SELECT {{missing}}"))
        Assert.Equal("{""RetVal"":10003,""RetMsg"":""Invalid query format."",""RetData"":""""}", Db(s, "SELEC 1"))
        ' A fresh client has no session, so it is refused before any query runs.
        Assert.Contains("""RetMsg"":""Please sign in.""", J(App.NewClient(), "BCMain/JSONDB.ashx?PartSQL=SELECT%201"))
        ' The query is a web part's, never the client's own.
        Assert.Equal("{""RetVal"":10004,""RetMsg"":""Invalid query format."",""RetData"":""""}", J(s, "BCMain/JSONDB.ashx?PartSQL=SELECT%201"))
    End Sub

    ''' <summary>
    ''' Covers the AsyncKey path: the request is queued for the event service, then polled by its
    ''' RequestID until the status reads Completed.
    ''' </summary>
    <Fact>
    Public Sub JSONDBRunsAsyncSQLThroughTheEventService()
        Dim s = App.SignedIn()
        ' The AsyncKey carries a token of its own, and the query embeds {{@@RequestID}}, so its
        ' reply can be matched to the id handed back.
        Dim Url = Part(App, "BCMain/JSONDB.ashx?PartSQL=" & Q("SELECT 7 AS RetVal, N'ran ' + {{@@RequestID}} AS RetMsg")) & "&AsyncKey=" & Q("AK{{@@LoginID}}")
        Dim First = J(s, Url)
        ' The first reply already holds the new request's id, which is needed for polling.
        Dim ID = Grab(First, "RequestID")
        ' The event service runs on its own schedule, so the first reply may show any of the three
        ' statuses.
        Assert.Matches("""RetMsg"":""(Queued|Running|Completed)""", First)
        Dim Done As String = ""
        ' Polls up to 40 times, 250 ms apart, which is about ten seconds, and stops at Completed.
        ' The poll URL names only the RequestID; its AsyncKey value is a placeholder.
        For i = 1 To 40
            Done = J(s, "BCMain/JSONDB.ashx?AsyncKey=x&RequestID=" & ID)
            If Done.Contains("Completed") Then Exit For
            Threading.Thread.Sleep(250)
        Next
        ' Once completed, RetVal is the query's own 7, RetMsg becomes Completed, and RetData
        ' starts with the RequestID.
        Assert.Contains("{""RetVal"":7,""RetMsg"":""Completed"",""RetData"":{""RequestID"":""" & ID & """", Done)
        ' The query's RetMsg saw {{@@RequestID}} as the same id the handler returned.
        Assert.Contains("""RetMsg"":""ran " & ID & """}}", Done)
        ' The signed-in login is 1, so the key template AK{{@@LoginID}} is stored as AK1.
        Assert.Equal("AK1", App.Scalar("SELECT RunKey FROM tblSvcEventsOnDemand2 WHERE RequestID=@g", "@g", Guid.Parse(ID)))

        ' A request with the key of one not yet ended joins it; a new one takes the client's RequestID.
        Dim Waiting = Guid.NewGuid()
        ' Seeds a Running request under JoinKey. The next call with that key must join it rather
        ' than run its own SQL.
        App.Scalar("INSERT INTO tblSvcEventsOnDemand2 (RequestID, RequestorLoginID, RunKey, RunSQL, RunStatus) VALUES (@g, 1, N'JoinKey', N'SELECT 1', N'Running')", "@g", Waiting)
        ' This call gives PartSQL directly, with no web part, yet it still joins. The query is
        ' never run, so only the waiting request's id and status come back.
        Assert.Contains("""RetMsg"":""Running"",""RetData"":{""RequestID"":""" & Waiting.ToString(), J(s, "BCMain/JSONDB.ashx?AsyncKey=JoinKey&PartSQL=SELECT%202"))
        Dim Mine = Guid.NewGuid()
        ' With a new key, the client's own RequestID becomes the new request's id.
        Assert.Contains("""RequestID"":""" & Mine.ToString(), J(s, Part(App, "BCMain/JSONDB.ashx?PartSQL=SELECT%203") & "&AsyncKey=Other&RequestID=" & Mine.ToString()))
        ' A RequestID that is not a GUID gives 10112.
        Assert.Contains("""RetVal"":10112", J(s, "BCMain/JSONDB.ashx?AsyncKey=K&RequestID=nope&PartSQL=SELECT%201"))
        ' An unresolved token in the AsyncKey gives 10111.
        Assert.Contains("""RetVal"":10111", J(s, "BCMain/JSONDB.ashx?AsyncKey=" & Q("{{nope}}") & "&PartSQL=SELECT%201"))
        ' An unresolved token in the SQL on the async path gives 10113.
        Assert.Contains("""RetVal"":10113", J(s, Part(App, "BCMain/JSONDB.ashx?PartSQL=" & Q("SELECT {{nope}}")) & "&AsyncKey=K2"))
        ' A PartSQL given directly, with a key that has no open request, is also refused with
        ' 10113.
        Assert.Contains("""RetVal"":10113", J(s, "BCMain/JSONDB.ashx?AsyncKey=K3&PartSQL=SELECT%201"))
    End Sub

    ''' <summary>
    ''' Covers GetTabs: static tabs, a dynamic tab that maps onto static ones, token filling, and
    ''' caching until ClearAllCache.
    ''' </summary>
    <Fact>
    Public Sub JSONGetTabsStaticAndDynamicFromTheCacheUntilCleared()
        ' ModuleKey is the prefix and the tab type joined by a dot, as in WPT.Main. {{TabParam}}
        ' in TabURL is filled from the request, so id=7 appears below.
        App.Scalar("INSERT INTO tblMainTabs (ModuleKey, DispOrder, TabTitle, TabURL) VALUES (N'WPT.Main', 1, N'Orders', N'o.aspx?id={{TabParam}}')")
        ' The DynamicTab row maps type Dyn onto Main's tabs and carries its own title, which uses
        ' {{DynamicTabParam}}.
        App.Scalar("INSERT INTO tblMainTabData (ModulePrefix, FnType, TabType, DynTabType, Title, Subtitle) VALUES (N'WPT', N'TabData', N'Main', N'', N'Title {{TabParam}}', N'Sub'), (N'WPT', N'DynamicTab', N'Dyn', N'Main', N'Dyn {{DynamicTabParam}}', N'DSub')")
        Dim s = App.SignedIn()
        Dim Tabs = J(s, "BCMain/JSON.ashx?Action=GetTabs&ModulePrefix=WPT&TabType=Main&TabParam=7")
        Assert.Contains("""Rows"":[{""TabKey"":", Tabs)
        Assert.Contains("""TabTitle"":""Orders"",""TabURL"":""o.aspx?id=7"",""Disabled"":false}]},""title"":""Title 7"",""subtitle"":""Sub""}}", Tabs)
        ' The dynamic type's row supplies title and subtitle, with D1 filled into the title.
        Assert.Contains("""title"":""Dyn D1"",""subtitle"":""DSub""", J(s, "BCMain/JSON.ashx?Action=GetTabs&ModulePrefix=WPT&DynamicTabType=Dyn&DynamicTabParam=D1&TabParam=7"))
        ' A dynamic tab type with no row is reported as a permission failure.
        Assert.Contains("No tab access permission (DT)", J(s, "BCMain/JSON.ashx?Action=GetTabs&ModulePrefix=WPT&DynamicTabType=None"))
        Assert.Contains("Missing ModulePrefix", J(s, "BCMain/JSON.ashx?Action=GetTabs&TabType=Main"))

        ' This tab is added after the first fetch.
        App.Scalar("INSERT INTO tblMainTabs (ModuleKey, DispOrder, TabTitle, TabURL) VALUES (N'WPT.Main', 2, N'Later', N'l.aspx')")
        ' An identical reply shows that GetTabs served its cached copy and did not see the new
        ' tab.
        Assert.Equal(Tabs, J(s, "BCMain/JSON.ashx?Action=GetTabs&ModulePrefix=WPT&TabType=Main&TabParam=7"))
        Assert.Equal("{""RetVal"":0,""RetMsg"":""Cache Cleared"",""RetData"":""""}", J(s, "BCMain/JSON.ashx?Action=ClearAllCache"))
        ' After the cache is cleared, the added tab shows up.
        Assert.Contains("""TabTitle"":""Later""", J(s, "BCMain/JSON.ashx?Action=GetTabs&ModulePrefix=WPT&TabType=Main&TabParam=7"))
        ' The tab data is cached apart for each AllQS.
        App.Scalar("INSERT INTO tblMainTabData (ModulePrefix, FnType, TabType, Title, Subtitle) VALUES (N'WPT', N'TabData', N'Qs', N'Qs {{AllQS}}', N'')")
        ' The Qs tab type needs at least one tab row of its own to answer.
        App.Scalar("INSERT INTO tblMainTabs (ModuleKey, TabTitle, TabURL) VALUES (N'WPT.Qs', N'Q', N'q.aspx')")
        ' Two AllQS values give two titles, so each value has its own cache entry.
        Assert.Contains("""title"":""Qs x1""", J(s, "BCMain/JSON.ashx?Action=GetTabs&ModulePrefix=WPT&TabType=Qs&AllQS=x1"))
        Assert.Contains("""title"":""Qs x2""", J(s, "BCMain/JSON.ashx?Action=GetTabs&ModulePrefix=WPT&TabType=Qs&AllQS=x2"))
    End Sub

    ''' <summary>
    ''' Covers the JSON.ashx config actions (table columns, SlickGrid setup, widgets, lookups) and
    ''' the event-service wake-up.
    ''' </summary>
    <Fact>
    Public Sub JSONConfigsWidgetsLookupsAndTheEventService()
        ' GetTableConfig looks this row up by ModulePrefix and RecType, joined as WPT.Inv.
        App.Scalar("INSERT INTO tblMainTableCols (Module, DispOrder, DBColName, UIColName, UIColWidth, UIEditControl) VALUES (N'WPT.Inv', 1, N'InvNo', N'Invoice', 80, N'int')")
        ' These rows exercise the column mapping. The t. prefix and the brackets are dropped from
        ' the field. The width-0 column is left out. Empty formatter and editor are omitted. The
        ' read-only column loses its editor. UIOthParams is split on the bullet into name: value
        ' pairs that become string properties.
        App.Scalar("INSERT INTO tblMainSlickGridCols (Module, DispOrder, DBColName, UIColName, UIColWidth, UIFormatter, UIEditor, UIOthParams, ReadOnly) VALUES " &
                   "(N'WPTGrid', 1, N't.ItemID', N'ID', 50, N'', N'Text', N'', 1), (N'WPTGrid', 2, N'[ItemName]', N'Name', 120, N'fmt', N'Text', N'sortable: true•cssClass: c1', 0), (N'WPTGrid', 3, N'Hidden', N'H', 0, N'', N'', N'', 0)")
        ' Every setting comes back in OthSettings as a string, e.g. RowHeight "25".
        App.Scalar("INSERT INTO tblMainSlickGridConfig (Module, RowHeight, AddSelColumn, ReqTimeoutMS, GetDataURL) VALUES (N'WPTGrid', 25, 1, 3000, N'get.ashx')")
        ' A lookup category of the form grid|Name is attached to that grid's OthDS under Name,
        ' here Status.
        App.Scalar("INSERT INTO tblMainLookup (LookupCat, LookupKey, Description) VALUES (N'WPTGrid|Status', N'A', N'Active'), (N'WPTGrid|Status', N'I', N'Inactive')")
        ' Two widgets are in category Search and one in Other, so a category filter has something
        ' to exclude.
        App.Scalar("INSERT INTO tblMainWidgets (WidgetID, Module, Category, DispOrder, WidgetHTML) VALUES (N'WW1', N'WPT', N'Search', 1, N'<b>1</b>'), (N'WW2', N'WPT', N'Search', 2, N'2'), (N'WW3', N'WPT', N'Other', 3, N'3')")
        Dim s = App.SignedIn()
        Assert.Contains("""Rows"":[{""ColKey"":", J(s, "BCMain/JSON.ashx?Action=GetTableConfig&ModulePrefix=WPT&RecType=Inv"))
        Assert.Contains("""UIColName"":""Invoice"",""DBColName"":""InvNo""", s.LastBody)
        ' An unknown RecType gives 10013.
        Assert.Contains("""RetVal"":10013", J(s, "BCMain/JSON.ashx?Action=GetTableConfig&ModulePrefix=WPT&RecType=None"))
        Dim Cfg = J(s, "BCMain/JSON.ashx?Action=GetSlickGridConfig&ModKey=WPTGrid")
        ' Column ids take the form Module|number, which the ColID checks in the provider test rely
        ' on.
        Assert.Matches("""RowKeyField"":""ItemID"",""columns"":\[\{""id"":""WPTGrid\|\d+"",""name"":""ID"",""field"":""ItemID"",""width"":50\},\{""id"":""WPTGrid\|\d+"",""name"":""Name"",""field"":""ItemName"",""formatter"":""fmt"",""width"":120,""editor"":""Text"",""sortable"":""true"",""cssClass"":""c1""\}\]", Cfg)
        Assert.Contains("""OthDS"":{""Status"":{""Name"":""Status"",""Cols"":[""LookupKey"",""Description""],""Rows"":[{""LookupKey"":""A"",""Description"":""Active""},{""LookupKey"":""I""", Cfg)
        Assert.Contains("""OthSettings"":{""RowHeight"":""25"",""AddSelColumn"":""1"",""ReqTimeoutMS"":""3000"",""GetDataURL"":""get.ashx""}", Cfg)
        ' An unknown ModKey gives 10014.
        Assert.Contains("""RetVal"":10014", J(s, "BCMain/JSON.ashx?Action=GetSlickGridConfig&ModKey=None"))
        ' Only the Search widgets come back, in DispOrder.
        Assert.Matches("""WidgetID"":""WW1"".*""WidgetID"":""WW2""", J(s, "BCMain/JSON.ashx?Action=GetSearchWidgets&Module=WPT&Category=Search"))
        Assert.DoesNotContain("WW3", s.LastBody)
        ' An ID selects a single widget, regardless of category.
        Assert.Contains("""WidgetID"":""WW2""", J(s, "BCMain/JSON.ashx?Action=GetSearchWidgets&Module=WPT&ID=WW2"))
        Assert.DoesNotContain("WW1", s.LastBody)
        ' The table name comes from a web part. LookupCat is a comma list in which an unknown
        ' entry just matches nothing, and LookupKey narrows the rows to I.
        Dim Lk = J(s, Part(App, "BCMain/JSON.ashx?Action=GetLookup&TblName=tblMainLookup") & "&LookupCat=" & Q("WPTGrid|Status, Nope") & "&LookupKey=I")
        Assert.Contains("""Rows"":[{""LookupCat"":""WPTGrid|Status"",""LookupKey"":""I"",""Description"":""Inactive""}]", Lk)
        ' Without a web part the same lookup returns no data.
        Assert.DoesNotContain("Inactive", J(s, "BCMain/JSON.ashx?Action=GetLookup&TblName=tblMainLookup&LookupKey=I"))
        Assert.Equal("{""RetVal"":0,""RetMsg"":"""",""RetData"":""""}", J(s, "BCMain/JSON.ashx?Action=WakeEventService"))
        Assert.Contains("AJAX Error-Please retry.", J(s, "BCMain/JSON.ashx?Action=NoSuchAction"))
        ' Points the service lookup at a name that does not exist, so the wake-up fails.
        App.Scalar("UPDATE tblMainLookup SET Description=N'NoSuchService' WHERE LookupCat=N'Services' AND LookupKey=N'EventService.exe'")
        Try
            Assert.Contains("Could not wake event service", J(s, "BCMain/JSON.ashx?Action=WakeEventService"))
        Finally
            ' Restored in Finally even if the assertion fails, because the async JSONDB test needs
            ' the event service to be found.
            App.Scalar("UPDATE tblMainLookup SET Description=N'TestEvent' WHERE LookupCat=N'Services' AND LookupKey=N'EventService.exe'")
        End Try
    End Sub

    ''' <summary>
    ''' Two columns for a grid: ItemID read-only and ItemName editable. The provider refuses a grid
    ''' that has no column rows.
    ''' </summary>
    Private Sub MakeGrid(ModKey As String)
        App.Scalar("INSERT INTO tblMainSlickGridCols (Module, DispOrder, DBColName, UIColName, ReadOnly) VALUES (@m, 1, N'ItemID', N'ID', 1), (@m, 2, N'ItemName', N'Name', 0)", "@m", ModKey)
    End Sub

    ''' <summary>
    ''' Covers each JSON_SlickGridDataProvider action and the column rules it enforces against the
    ''' grid's columns.
    ''' </summary>
    <Fact>
    Public Sub SlickGridProviderRunsTheGridsActions()
        ' Secret is not one of the grid's columns, which lets a column token naming it be shown as
        ' refused.
        App.Scalar("CREATE TABLE tblWPTItems (ItemID int PRIMARY KEY, ItemName nvarchar(100), Secret nvarchar(100))")
        App.Scalar("INSERT INTO tblWPTItems (ItemID, ItemName, Secret) VALUES (1, N'a<b', N's1'), (2, N'c', N's2')")
        MakeGrid("WPTSG")
        Dim s = App.SignedIn()
        ' Puts the Action and PartSQL into a web part. ModKey and the token values travel in the
        ' client's part of the URL.
        Dim Go = Function(Action As String, Sql As String, More As String) J(s, Part(App, "BCMain/JSON_SlickGridDataProvider.ashx?Action=" & Action & "&PartSQL=" & Q(Sql)) & "&ModKey=WPTSG" & More)
        ' SafeCharCheck=1 HTML-encodes text values, so a<b comes back as a&lt;b.
        Assert.Contains("""Rows"":[{""ItemID"":1,""ItemName"":""a&lt;b""},{""ItemID"":2,""ItemName"":""c""}]", Go("GetData", "SELECT ItemID, ItemName FROM tblWPTItems ORDER BY ItemID", "&SafeCharCheck=1"))
        ' Without that flag, < is only JSON-escaped. {{#Col}} inserts a column name and {{ID|int}}
        ' inserts a number.
        Assert.Contains("""ItemName"":""a\u003cb""", Go("GetData", "SELECT {{#Col}} FROM tblWPTItems WHERE ItemID={{ID|int}}", "&Col=ItemName&ID=1"))
        ' A column token naming a column outside the grid's columns gives 10004.
        Assert.Contains("""RetVal"":10004", Go("GetData", "SELECT {{#Col}} FROM tblWPTItems", "&Col=Secret"))
        ' The write actions read their outcome from a result set holding RetMsg, Success and
        ' DelIDs.
        Const Ok As String = "; SELECT N'ok' AS RetMsg, 1 AS Success, N'' AS DelIDs"
        ' The INSERT returns no result set, so the outcome set is Table and the row after it is
        ' Table1. That row is returned as UpdIns.
        Assert.Equal("{""RetVal"":0,""RetMsg"":""ok"",""RetData"":{""UpdIns"":{""Name"":""Table1"",""Cols"":[""ItemID"",""ItemName""],""Rows"":[{""ItemID"":3,""ItemName"":""new""}]}}}",
                     Go("AddRow", "INSERT INTO tblWPTItems (ItemID, ItemName) VALUES (3, {{Name}})" & Ok & "; SELECT ItemID, ItemName FROM tblWPTItems WHERE ItemID=3", "&Name=new"))
        ' Posted as a JSON body: the IDs array fills {{IDs|int}} as a list, and DelIDs 1•3 is
        ' split on the bullet into the Del array. Row 3 is the one AddRow just created.
        Dim Del = s.Client.PostAsync(Part(App, "BCMain/JSON_SlickGridDataProvider.ashx?Action=DelRow&PartSQL=" & Q("DELETE FROM tblWPTItems WHERE ItemID IN ({{IDs|int}}); SELECT N'gone' AS RetMsg, 1 AS Success, N'1•3' AS DelIDs")),
            New StringContent("{""ModKey"":""WPTSG"",""IDs"":[1,3]}", Text.Encoding.UTF8, "application/json")).Result
        Assert.Equal("{""RetVal"":0,""RetMsg"":""gone"",""RetData"":{""Del"":[""1"",""3""]}}", Del.Content.ReadAsStringAsync().Result)
        ' A minimum of 2 proves that row 1 was really deleted.
        Assert.Equal("2", CStr(App.Scalar("SELECT MIN(ItemID) FROM tblWPTItems")))
        Assert.Contains("""RetVal"":0", Go("UpdRow", "UPDATE tblWPTItems SET ItemName={{Name}} WHERE ItemID=2" & Ok, "&Name=u"))
        ' Success 0 gives 10006 and keeps the query's message.
        Assert.Equal("{""RetVal"":10006,""RetMsg"":""refused"",""RetData"":""""}", Go("Custom", "SELECT N'refused' AS RetMsg, 0 AS Success, N'' AS DelIDs", ""))
        ' A reply with no outcome columns gives 10003.
        Assert.Contains("""RetVal"":10003", Go("Custom", "SELECT 1 AS Other", ""))
        Assert.Equal("1", CStr(App.Scalar("SELECT COUNT(*) FROM tblWPTItems WHERE ItemName=N'u'")))

        ' UpdRowFld: the column named by ColID (…|ColKey) must be the field named and one the login may update.
        Dim ColKey = Function(Col As String) CStr(App.Scalar("SELECT ColKey FROM tblMainSlickGridCols WHERE Module=N'WPTSG' AND DBColName=@c", "@c", Col))
        Dim Upd = "UPDATE tblWPTItems SET {{#FldName}}={{Val}} WHERE ItemID=2" & Ok
        ' The bracketed field name still matches the ItemName column named by ColID.
        Assert.Contains("""RetMsg"":""ok""", Go("UpdRowFld", Upd, "&ColID=WPTSG|" & ColKey("ItemName") & "&FldName=[ItemName]&Val=v2"))
        ' ItemID is read-only, so the update is refused.
        Assert.Contains("""RetVal"":10006", Go("UpdRowFld", Upd, "&ColID=WPTSG|" & ColKey("ItemID") & "&FldName=ItemID&Val=9"))
        ' ColID names ItemName but FldName names ItemID, and the mismatch is refused.
        Assert.Contains("""RetVal"":10006", Go("UpdRowFld", Upd, "&ColID=WPTSG|" & ColKey("ItemName") & "&FldName=ItemID&Val=9"))
        ' Dotted tokens such as FNData.FldName read nested JSON. The reply is not checked; the row
        ' is checked next.
        s.Client.PostAsync(Part(App, "BCMain/JSON_SlickGridDataProvider.ashx?Action=UpdRowFld&PartSQL=" & Q("UPDATE tblWPTItems SET {{#FNData.FldName}}={{FNData.Val}} WHERE ItemID=2" & Ok)),
            New StringContent("{""ModKey"":""WPTSG"",""FNData"":{""ColID"":""WPTSG|" & ColKey("ItemName") & """,""FldName"":""ItemName"",""Val"":""v3""}}", Text.Encoding.UTF8, "application/json")).Wait()
        Assert.Equal("v3", App.Scalar("SELECT ItemName FROM tblWPTItems WHERE ItemID=2"))

        ' An unknown grid is refused with 10012 before the PartSQL matters.
        Assert.Contains("""RetVal"":10012,""RetMsg"":""No access to grid columns.""", J(s, "BCMain/JSON_SlickGridDataProvider.ashx?ModKey=Nope&Action=GetData&PartSQL=SELECT%201"))
        ' An unknown action gives 10007.
        Assert.Contains("""RetVal"":10007", Go("Sideways", "SELECT 1", ""))
    End Sub

    ''' <summary>
    ''' Covers how the three _SGCfg actions clear a grid's cached config, each naming the grid a
    ''' different way.
    ''' </summary>
    <Fact>
    Public Sub SlickGridConfigActionsDropTheCachedConfig()
        MakeGrid("WPTCfgA") : MakeGrid("WPTCfgB") : MakeGrid("WPTCfgC")
        Dim s = App.SignedIn()
        Dim Cfg = Function(M As String) J(s, "BCMain/JSON.ashx?Action=GetSlickGridConfig&ModKey=" & M)
        Dim Rename = Sub(M As String) App.Scalar("UPDATE tblMainSlickGridCols SET UIColName=N'Renamed' WHERE Module=@m AND DBColName=N'ItemName'", "@m", M)
        ' For each grid: fetch the config so it is cached, rename a column, then fetch again. The
        ' old name proves the cached copy was served.
        For Each M In {"WPTCfgA", "WPTCfgB", "WPTCfgC"} : Cfg(M) : Rename(M) : Assert.DoesNotContain("Renamed", Cfg(M)) : Next
        ' Every call uses a query that succeeds. Only the extra parameters differ.
        Dim Go = Function(Action As String, More As String) J(s, Part(App, "BCMain/JSON_SlickGridDataProvider.ashx?Action=" & Action & "&PartSQL=" & Q("SELECT N'' AS RetMsg, 1 AS Success, N'' AS DelIDs")) & "&ModKey=WPTCfgA" & More)
        ' SGModule names the grid whose cache is cleared.
        Go("AddRow_SGCfg", "&SGModule=WPTCfgA")
        Assert.Contains("Renamed", Cfg("WPTCfgA"))
        ' RowIDs is a space-separated list of Module|key entries. Grid B is named only there.
        Go("DelRow_SGCfg", "&RowIDs=" & Q("WPTCfgB|1 WPTCfgB|2"))
        Assert.Contains("Renamed", Cfg("WPTCfgB"))
        Dim Key = App.Scalar("SELECT ColKey FROM tblMainSlickGridCols WHERE Module=N'WPTCfgA' AND DBColName=N'ItemName'")
        ' ModKey and ColID point at grid A's editable column, while RowID names C. Only C is
        ' checked for a cleared cache.
        Go("UpdRowFld_SGCfg", "&RowID=" & Q("WPTCfgC|9") & "&ColID=WPTCfgA|" & Key & "&FldName=ItemName")
        Assert.Contains("Renamed", Cfg("WPTCfgC"))
    End Sub

    ''' <summary>
    ''' Covers web part rules: the part's SQL overrides the client's, plus logging, handler match,
    ''' secret key, group access, allowed origins and per-parameter caching.
    ''' </summary>
    <Fact>
    Public Sub AWebPartSuppliesTheQueryAndItsRules()
        ' WPT1 has a token, an allowed external domain and logging. WPT2 needs a secret key. WPT3
        ' is restricted to a group. WPT4 caches for 60 s, keyed on {{k}}.
        App.Scalar("INSERT INTO tblSecWebParts (WebPartID, HandlerURL, AllowedExternalDomains, ReqSecretKey, CacheDurationS, CacheOnParams, LogType) VALUES " &
                   "(N'WPT1', N'/BCMain/JSONDB.ashx?PartSQL=SELECT%20{{x}}%20AS%20X', N'friend.example', N'', 0, N'', N'1'), (N'WPT2', N'/BCMain/JSONDB.ashx?PartSQL=SELECT%201', N'', N'k3y', 0, N'', N''), " &
                   "(N'WPT3', N'/BCMain/JSONDB.ashx?PartSQL=SELECT%201', N'', N'', 0, N'', N''), (N'WPT4', N'/BCMain/JSONDB.ashx?PartSQL=SELECT%20COUNT(*)%20AS%20N%20FROM%20tblMainLogs', N'', N'', 60, N'{{k}}', N'')")
        App.Scalar("INSERT INTO tblSecGroups (GroupName) VALUES (N'WPT Readers')")
        ' Granting WPT3 to a group limits it to that group's members.
        App.Scalar("INSERT INTO tblSecObjectAccess (ObjType, ObjKey, GroupID) SELECT N'tblSecWebParts', N'WPT3', GroupID FROM tblSecGroups WHERE GroupName=N'WPT Readers'")
        Dim s = App.SignedIn()
        ' The client's PartSQL is ignored and WPT1's query runs, with x filled in.
        Assert.Contains("""Rows"":[{""X"":""hi""}]", J(s, "BCMain/JSONDB.ashx?WebPartID=WPT1&x=hi&PartSQL=SELECT%20666"))
        ' LogType 1 writes one WebPart log entry with the method and query.
        Assert.Equal(1, CInt(App.Scalar("SELECT COUNT(*) FROM tblMainLogs WHERE LogModuleCategory=N'WebPart' AND Details LIKE N'WPT1: GET %x=hi%'")))
        ' A web part registered for one handler is refused by another.
        Assert.Contains("is not for this handler", J(s, "BCMain/JSON_SlickGridDataProvider.ashx?WebPartID=WPT1&ModKey=x"))
        Assert.Contains("Web part Nope not found.", J(s, "BCMain/JSONDB.ashx?WebPartID=Nope"))
        Assert.Contains("Invalid secret key.", J(s, "BCMain/JSONDB.ashx?WebPartID=WPT2&SecretKey=bad"))
        Assert.Contains("""RetVal"":0", J(s, "BCMain/JSONDB.ashx?WebPartID=WPT2&SecretKey=k3y"))
        ' Login 1 is not yet in the group.
        Assert.Contains("No access to web part WPT3.", J(s, "BCMain/JSONDB.ashx?WebPartID=WPT3"))
        ' Adding login 1 to the group grants access.
        App.Scalar("INSERT INTO tblSecGroupMembers (GroupID, LoginID) SELECT GroupID, 1 FROM tblSecGroups WHERE GroupName=N'WPT Readers'")
        Assert.Contains("""RetVal"":0", J(s, "BCMain/JSONDB.ashx?WebPartID=WPT3"))

        ' Sends a GET carrying an Origin header, as a cross-site browser request would.
        Dim Ext = Function(Origin As String)
                      Dim m As New HttpRequestMessage(HttpMethod.Get, "BCMain/JSONDB.ashx?WebPartID=WPT1&x=o")
                      m.Headers.Add("Origin", Origin)
                      Return s.Client.SendAsync(m).Result
                  End Function
        Dim r = Ext("http://friend.example")
        ' An allowed origin is echoed back in Access-Control-Allow-Origin.
        Assert.Equal("http://friend.example", r.Headers.GetValues("Access-Control-Allow-Origin").Single())
        ' Any other origin is refused by its host name.
        Assert.Contains("Requests from evil.example are not allowed.", Ext("http://evil.example").Content.ReadAsStringAsync().Result)

        ' A cached reply per value of the web part's CacheOnParams.
        Dim A = J(s, "BCMain/JSONDB.ashx?WebPartID=WPT4&k=a")
        ' A request in between, so the repeat below cannot just reuse the latest reply.
        J(s, "BCMain/JSONDB.ashx?WebPartID=Nope")
        Assert.Equal(A, J(s, "BCMain/JSONDB.ashx?WebPartID=WPT4&k=a"))
        ' k=b must not reuse the k=a entry, and its fresh count differs from the cached one.
        Assert.NotEqual(A, J(s, "BCMain/JSONDB.ashx?WebPartID=WPT4&k=b"))
    End Sub

    ''' <summary>
    ''' Covers the XML definition that GetWebPartDefn builds for each kind of handler URL.
    ''' </summary>
    <Fact>
    Public Sub GetWebPartDefnDescribesEachKindOfWebPart()
        App.Scalar("INSERT INTO tblSecWebParts (WebPartID, HandlerURL, AllowedExternalDomains, ReqSecretKey, CacheDurationS, CacheOnParams, LogType, UsageRemarks) VALUES " &
                   "(N'WPD1', N'/BCMain/JSONDB.ashx?PartSQL=SELECT%20{{x}}&AsyncKey=K1', N'a.example', N's', 5, N'{{x}}', N'1', N'Use it'), " &
                   "(N'WPD2', N'/BCMain/JSON_SlickGridDataProvider.ashx?Action=GetData&PartSQL=SELECT%201', N'', N'', 0, N'', N'', N''), " &
                   "(N'WPD3', N'/ImportExport/ExportXLSX.ashx?PartSQL=SELECT%202&SN1=One&SN2=Two&Filename=f.xlsx', N'', N'', 0, N'', N'', N''), " &
                   "(N'WPD4', N'/BCMain/SlickGridDataExport.ashx?Action=SELECT%203&SN1=S', N'', N'', 0, N'', N'', N''), (N'WPD5', N'/Other/Page.aspx?a=1', N'', N'', 0, N'', N'', N'')")
        ' The report links to WPD3 through ReportSrc, which adds the report's fields to that
        ' definition.
        App.Scalar("INSERT INTO tblMainReports (ReportID, ReportName, Description, DisplayCategory, ReportSrc, DispOrder, ReportType) VALUES (N'WPDR', N'Rpt', N'Desc', N'Cat', N'WPD3', 4, N'ExportWebPartID')")
        ' Group 1 appears in the definition by name, under SecGroupNames.
        App.Scalar("INSERT INTO tblSecObjectAccess (ObjType, ObjKey, GroupID) VALUES (N'tblSecWebParts', N'WPD1', 1)")
        ' This client is not signed in, yet the definitions are still served.
        Dim s = App.NewClient()
        Dim Defn = Function(ID As String) J(s, "BCMain/GetWebPartDefn.ashx?WebPartID=" & ID)
        ' The SQL is read out of PartSQL and the AsyncKey is split off from it. HandlerURL stays
        ' empty, and the secret shows only as ReqSecret="1".
        Dim d = Defn("WPD1")
        Assert.StartsWith("<?xml", d)
        Assert.EndsWith("<WebPart WPType=""Exec SQL"" AllowedExternalDomains=""a.example"" ReqSecret=""1"" LogType=""1"" CacheDurationS=""5"" CacheOnParams=""{{x}}"" SecGroupNames=""Security Admin"">" & vbCrLf &
                        vbTab & "<HandlerURL><![CDATA[]]></HandlerURL>" & vbCrLf & vbTab & "<SGAction></SGAction>" & vbCrLf & vbTab & "<SQL><![CDATA[SELECT {{x}}]]></SQL>" & vbCrLf &
                        vbTab & "<SQLAsyncKey>K1</SQLAsyncKey>" & vbCrLf & vbTab & "<UsageRemarks><![CDATA[Use it]]></UsageRemarks>" & vbCrLf & "</WebPart>", d)
        ' A SlickGrid provider URL reports its Action as SGAction.
        Assert.Matches("WPType=""SlickGrid""[^>]*>\s*<HandlerURL><!\[CDATA\[\]\]></HandlerURL>\s*<SGAction>GetData</SGAction>\s*<SQL><!\[CDATA\[SELECT 1\]\]>", Defn("WPD2"))
        ' SN1 and SN2 are joined with | as ExportSheetnames. The linked report supplies the
        ' category, name, description and order.
        Assert.Contains("WPType=""Export SQL"" AllowedExternalDomains="""" ReqSecret=""0"" LogType="""" CacheDurationS=""0"" CacheOnParams="""" ExportFilename=""f.xlsx"" ExportSheetnames=""One|Two"" ExportReportCategory=""Cat"" ExportReportName=""Rpt"" ExportReportDescription=""Desc"" ExportReportDispOrder=""4""", Defn("WPD3"))
        ' For SlickGridDataExport the Action holds the SQL, and SGAction becomes Export.
        Assert.Matches("WPType=""SlickGrid""[^>]*ExportSheetnames=""S"" ExportReportCategory=""""[^>]*>\s*<HandlerURL><!\[CDATA\[\]\]></HandlerURL>\s*<SGAction>Export</SGAction>\s*<SQL><!\[CDATA\[SELECT 3\]\]>", Defn("WPD4"))
        ' Any other URL is described as Handler URL, with the URL kept whole.
        Assert.Contains("WPType=""Handler URL""", Defn("WPD5"))
        Assert.Contains("<HandlerURL><![CDATA[/Other/Page.aspx?a=1]]></HandlerURL>", s.LastBody)
        ' An unknown id gets a plain message rather than XML.
        Assert.Equal("Nope not found.", Defn("Nope"))
    End Sub

    ''' <summary>
    ''' Covers HTMLPart: it returns the web part's HTMLPart parameter as raw HTML.
    ''' </summary>
    <Fact>
    Public Sub HTMLPartAnswersItsParameterAsHTML()
        Dim s = App.SignedIn()
        ' The markup and & come back unescaped, as text/html.
        Dim r = s.Client.GetAsync(Part(App, "BCMain/HTMLPart.ashx?HTMLPart=" & Q("<b>Hi & bye</b>"))).Result
        Assert.Equal("text/html", r.Content.Headers.ContentType.MediaType)
        Assert.Equal("<b>Hi & bye</b>", r.Content.ReadAsStringAsync().Result)
        ' Without a web part the reply is empty.
        Assert.Equal("", s.Client.GetStringAsync("BCMain/HTMLPart.ashx?HTMLPart=" & Q("<b>Hi</b>")).Result)
        Assert.Contains("Please sign in.", App.NewClient().Client.GetStringAsync("BCMain/HTMLPart.ashx?HTMLPart=x").Result)
    End Sub

    ''' <summary>
    ''' Covers Proxy: it relays GET and POST to the web part's ResourceURL and passes back the
    ''' status, content type and body.
    ''' </summary>
    <Fact>
    Public Sub ProxyRelaysToTheResourceURL()
        ' Binding to port 0 gets a free port, which is released for HttpListener to use.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim Port = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Dim Srv As New Net.HttpListener
        Srv.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Srv.Start()
        ' Echo server for exactly three requests: it answers with method, path and query, content
        ' type and body. /gone gets 404, everything else 202.
        Dim Serve = Task.Run(Sub()
                                 For i = 1 To 3
                                     Dim c = Srv.GetContext()
                                     Dim Body = New IO.StreamReader(c.Request.InputStream).ReadToEnd()
                                     Dim b = Text.Encoding.UTF8.GetBytes(c.Request.HttpMethod & " " & c.Request.Url.PathAndQuery & " " & c.Request.ContentType & " " & Body)
                                     c.Response.StatusCode = If(c.Request.Url.AbsolutePath = "/gone", 404, 202)
                                     c.Response.ContentType = "text/x-echo"
                                     c.Response.OutputStream.Write(b, 0, b.Length)
                                     c.Response.Close()
                                 Next
                             End Sub)
        Try
            Dim s = App.SignedIn()
            ' The client's extra q=2 is appended to the resource URL's own query.
            Dim r = s.Get(Part(App, "BCMain/Proxy.ashx?ResourceURL=" & Q("http://127.0.0.1:" & Port & "/res?a=1")) & "&q=2")
            Assert.Equal(Net.HttpStatusCode.Accepted, r.StatusCode)
            Assert.Equal("text/x-echo", r.Content.Headers.ContentType.MediaType)
            ' The two trailing spaces come from an empty content type and an empty body.
            Assert.Equal("GET /res?a=1&q=2  ", s.LastBody)
            r = s.Client.PostAsync(Part(App, "BCMain/Proxy.ashx?ResourceURL=" & Q("http://127.0.0.1:" & Port & "/post")), New StringContent("{""k"":1}", Text.Encoding.UTF8, "application/json")).Result
            ' The POST body and its content type reach the resource unchanged.
            Assert.Equal("POST /post application/json; charset=utf-8 {""k"":1}", r.Content.ReadAsStringAsync().Result)
            ' An error status comes back with its body; an address of the client's own is refused.
            Assert.Equal(Net.HttpStatusCode.NotFound, s.Get(Part(App, "BCMain/Proxy.ashx?ResourceURL=" & Q("http://127.0.0.1:" & Port & "/gone"))).StatusCode)
            ' The 404 body is relayed, not replaced.
            Assert.Equal("GET /gone  ", s.LastBody)
            ' All three served requests have finished, so the refusal below cannot have reached
            ' the echo server.
            Assert.True(Serve.Wait(10000))
            ' A ResourceURL given directly, with no web part, is refused with 403.
            Assert.Equal(Net.HttpStatusCode.Forbidden, s.Get("BCMain/Proxy.ashx?ResourceURL=" & Q("http://127.0.0.1:" & Port & "/res")).StatusCode)
        Finally
            ' Stopping the listener in Finally releases the port even if an assertion fails.
            Srv.Stop()
        End Try
    End Sub
End Class
