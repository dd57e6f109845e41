' Stand-in for Peter Blum's Peter's Date Package: CS_Calendar (a month table that posts back the chosen date),
' SpecialDates / SpecialSingleDate (dates the calendar marks with a CSS class) and SelectableState.
Imports System.Globalization

Namespace PeterBlum.PetersDatePackage
    Public Enum SelectableState
        [Default]
        NotSelectable
    End Enum

    Public Class SpecialSingleDate
        Public xDate As Date, xSelectable As SelectableState, xDescription As String, xCssClass As String
        Public Sub New(ByVal pDate As Date, ByVal pSelectable As SelectableState, ByVal pDescription As String, ByVal pCssClass As String, ByVal pCalendarCssClass As String, ByVal pToolTip As String)
            xDate = pDate.Date : xSelectable = pSelectable : xDescription = pDescription : xCssClass = pCssClass
        End Sub
    End Class

    ' Holds the dates to mark; kept in view state so the marks survive postbacks.
    Public Class SpecialDates
        Inherits Control
        Public ReadOnly Property xDates As New List(Of SpecialSingleDate)
        Protected Overrides Function SaveViewState() As Object
            If xDates.Count = 0 Then Return Nothing
            Return xDates.SelectMany(Function(d) New Object() {d.xDate, CInt(d.xSelectable), d.xDescription, d.xCssClass}).ToArray()
        End Function
        Protected Overrides Sub LoadViewState(ByVal state As Object)
            Dim a As Object() = state
            For i As Integer = 0 To a.Length - 4 Step 4
                xDates.Add(New SpecialSingleDate(a(i), a(i + 1), a(i + 2), a(i + 3), "", ""))
            Next
        End Sub
    End Class

    ' Renders the month of xVisibleDate; a click on a day posts back, sets xSelectedDate and raises OnDateChanged.
    Public Class CS_Calendar
        Inherits WebControl
        Implements IPostBackEventHandler
        Public Event OnDateChanged As EventHandler
        Public Property xSpecialDatesControlID As String

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Table)
        End Sub

        Public Property xSelectedDate As Date
            Get
                Return If(ViewState("Sel"), Date.MinValue)
            End Get
            Set(ByVal value As Date)
                ViewState("Sel") = value
            End Set
        End Property

        Public Property xVisibleDate As Date
            Get
                Return If(ViewState("Vis"), Today)
            End Get
            Set(ByVal value As Date)
                ViewState("Vis") = value
            End Set
        End Property

        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim d As Date = Date.ParseExact(Mid(eventArgument, 2), "yyyyMMdd", CultureInfo.InvariantCulture)
            xVisibleDate = d
            If Left(eventArgument, 1) = "D" Then
                xSelectedDate = d
                RaiseEvent OnDateChanged(Me, EventArgs.Empty)
            End If
        End Sub

        Private Function Link(ByVal Arg As String, ByVal d As Date, ByVal Text As String) As String
            Return "<a href=""" & HttpUtility.HtmlAttributeEncode(Page.ClientScript.GetPostBackClientHyperlink(Me, Arg & d.ToString("yyyyMMdd", CultureInfo.InvariantCulture))) & """>" & Text & "</a>"
        End Function

        Protected Overrides Sub RenderContents(ByVal w As HtmlTextWriter)
            Dim marks As New Dictionary(Of Date, SpecialSingleDate)
            Dim sd As SpecialDates = If(Len(xSpecialDatesControlID) > 0, TryCast(NamingContainer.FindControl(xSpecialDatesControlID), SpecialDates), Nothing)
            If sd IsNot Nothing Then
                For Each s As SpecialSingleDate In sd.xDates
                    marks(s.xDate) = s
                Next
            End If
            Dim m As New Date(xVisibleDate.Year, xVisibleDate.Month, 1)
            w.Write("<tr><th>" & Link("M", m.AddMonths(-1), "&lt;") & "</th><th colspan=""5"">" & m.ToString("MMMM yyyy") & "</th><th>" & Link("M", m.AddMonths(1), "&gt;") & "</th></tr><tr>")
            For i As Integer = 0 To 6
                w.Write("<th>" & DateTimeFormatInfo.CurrentInfo.AbbreviatedDayNames(i) & "</th>")
            Next
            Dim d As Date = m.AddDays(-m.DayOfWeek)
            For i As Integer = 0 To 41
                If i Mod 7 = 0 Then w.Write("</tr><tr>")
                Dim s As SpecialSingleDate = Nothing, css As String = IIf(d.Month <> m.Month, "OtherMonth", "")
                If marks.TryGetValue(d, s) Then css &= " " & s.xCssClass
                If d = xSelectedDate Then css &= " Selected"
                w.Write("<td" & If(css = "", "", " class=""" & Trim(css) & """") & If(s Is Nothing, "", " title=""" & HttpUtility.HtmlAttributeEncode(s.xDescription) & """") & ">")
                w.Write(If(s IsNot Nothing AndAlso s.xSelectable = SelectableState.NotSelectable, CStr(d.Day), Link("D", d, d.Day)))
                w.Write("</td>")
                d = d.AddDays(1)
            Next
            w.Write("</tr>")
        End Sub
    End Class
End Namespace

' Namespace imported by the project (Imports PetersDatePackage.PetersDateTime); nothing of it is called.
Namespace PetersDatePackage
    Public Module PetersDateTime
    End Module
End Namespace
