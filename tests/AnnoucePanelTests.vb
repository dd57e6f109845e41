''' <summary>
''' Requests AnnoucePanel.aspx with a fresh client of the shared App fixture, expecting status OK,
''' the no-announcements message and the Form1 form.
''' </summary>
<Collection("App")>
Public Class AnnoucePanelTests
    Private ReadOnly App As AppFixture

    Public Sub New(App As AppFixture)
        Me.App = App
    End Sub

    <Fact>
    Public Sub ServesItsMarkup()
        Dim s = App.NewClient()
        Dim r = s.Get("AnnoucePanel.aspx")
        Assert.Equal(Net.HttpStatusCode.OK, r.StatusCode)
        Assert.Contains("There are no announcements.", s.LastBody)
        Assert.Contains("id=""Form1""", s.LastBody)
    End Sub
End Class
