Imports System.Text.RegularExpressions

''' <summary>An HTTP client with cookies that can post a WebForms page back with its hidden state fields.</summary>
Public Class WebClientSession
    Public ReadOnly Client As HttpClient
    Public LastUrl As String
    Public LastBody As String

    Public Sub New(BaseUrl As String)
        Dim h As New HttpClientHandler With {.CookieContainer = New Net.CookieContainer(), .AllowAutoRedirect = False}
        Client = New HttpClient(h) With {.BaseAddress = New Uri(BaseUrl), .Timeout = TimeSpan.FromSeconds(180)}
    End Sub

    Public Function [Get](Url As String) As HttpResponseMessage
        Dim r = Client.GetAsync(Url).Result
        LastUrl = Url
        LastBody = r.Content.ReadAsStringAsync().Result
        Return r
    End Function

    ''' <summary>Posts the last page back with its hidden fields, the given fields on top.</summary>
    Public Function PostBack(Fields As Dictionary(Of String, String)) As HttpResponseMessage
        Dim Form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(LastBody, "<input[^>]*type=""hidden""[^>]*>", RegexOptions.IgnoreCase)
            Dim n = Regex.Match(m.Value, "name=""([^""]*)""").Groups(1).Value
            Form(n) = Net.WebUtility.HtmlDecode(Regex.Match(m.Value, "value=""([^""]*)""").Groups(1).Value)
        Next
        For Each kv In Fields
            Form(kv.Key) = kv.Value
        Next
        Dim r = Client.PostAsync(LastUrl, New FormUrlEncodedContent(Form)).Result
        LastBody = r.Content.ReadAsStringAsync().Result
        Return r
    End Function
End Class

''' <summary>The request helpers the test classes share.</summary>
Public Module WebHelpers
    Public Function Q(s As String) As String
        Return Uri.EscapeDataString(s)
    End Function

    ' Posts the JSON data as the form field "data", as the web pages do.
    Public Function Post(s As WebClientSession, Url As String, Optional Data As String = "{}") As HttpResponseMessage
        Return s.Client.PostAsync(Url, New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"data", Data}})).Result
    End Function

    ' Registers Url (a handler and its query) as a web part, and returns the handler's URL that names it.
    Public Function Part(App As AppFixture, Url As String) As String
        Dim ID = Guid.NewGuid().ToString("N")
        App.Scalar("INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (@i, @u)", "@i", ID, "@u", "/" & Url)
        Return Split(Url, "?")(0) & "?WebPartID=" & ID
    End Function

    Public Function Body(r As HttpResponseMessage) As String
        Return r.Content.ReadAsStringAsync().Result.TrimStart(ChrW(&HFEFF))
    End Function
End Module
