' Stand-in for FarPoint Spread for ASP.NET (FarPoint.Web.Spread): a spreadsheet control with sheets, columns, rows and
' cells whose column cell types paint each cell; it renders the active sheet as an HTML table.
Imports System.Globalization

Namespace FarPoint.Web.Spread.Model
  Public Enum ReferenceStyle
    A1
    R1C1
  End Enum
End Namespace

Namespace FarPoint.Web.Spread

  Public Enum ButtonType
    PushButton
    LinkButton
    ImageButton
  End Enum

  Public Class Appearance
    Inherits Style
  End Class

  Public Class Inset
    Public Left, Top, Right, Bottom As Integer
  End Class

  Public Class CommandBarInfo
    Public Property Visible As Boolean = True
  End Class

  Public Class Cell
    Public Property Value As Object
    Private _Text As String
    Public Property Text As String
      Get
        Return If(_Text, Convert.ToString(Value, CultureInfo.CurrentCulture))
      End Get
      Set(v As String)
        _Text = v
      End Set
    End Property
  End Class

  Public Class Column
    ''' <summary>
    ''' DataField is stored but never read, as the sheet has no data source; FarPoint Spread fills
    ''' the column from this field of its bound data.
    ''' </summary>
    Public Property DataField As String = ""
    Public Property Locked As Boolean
    Public Property Width As Integer = 100
    Public Property CellType As BaseCellType
    Public Property Resizable As Boolean = True
    Public Property TabStop As Boolean = True
    Friend ReadOnly Header As New Cell
  End Class

  Public Class ColumnCollection
    Friend ReadOnly Items As New List(Of Column)
    Friend Sheet As SheetView
    Default Public ReadOnly Property Item(ByVal i As Integer) As Column
      Get
        Return Items(i)
      End Get
    End Property
    Public ReadOnly Property Count As Integer
      Get
        Return Items.Count
      End Get
    End Property
    Public Sub Add(ByVal Index As Integer, ByVal N As Integer)
      For k As Integer = 1 To N : Items.Insert(Index, New Column) : Next
      Sheet.Move(False, Index, N)
    End Sub
    Public Sub Remove(ByVal Index As Integer, ByVal N As Integer)
      Items.RemoveRange(Index, N)
      Sheet.Move(False, Index, -N)
    End Sub
  End Class

  Public Class RowCollection
    Friend Sheet As SheetView
    Public Property Count As Integer
    Public Sub Add(ByVal Index As Integer, ByVal N As Integer)
      Count += N
      Sheet.Move(True, Index, N)
    End Sub
    Public Sub Remove(ByVal Index As Integer, ByVal N As Integer)
      Count -= N
      Sheet.Move(True, Index, -N)
    End Sub
  End Class

  Public Class SheetHeader
    Public ReadOnly Property DefaultStyle As New Appearance
    Friend Sheet As SheetView, IsColumn As Boolean
    Public ReadOnly Property Cells(ByVal Row As Integer, ByVal Col As Integer) As Cell
      Get
        ' Row header cells are new objects on each call, so text set on them is dropped and no row
        ' header is drawn; FarPoint Spread keeps and shows them.
        Return If(IsColumn, Sheet.Columns(Col).Header, New Cell)
      End Get
    End Property
  End Class

  Public Class SheetView
    Private _Cells As New Dictionary(Of Long, Cell)
    Public Property SheetName As String = "Sheet1"
    Public Property AutoPostBack As Boolean
    Public Property AutoCalculation As Boolean
    ''' <summary>
    ''' OnPreRender draws every row on one page whatever this holds, while FarPoint Spread shows
    ''' this many rows per page with paging.
    ''' </summary>
    Public Property PageSize As Integer = 10
    Public Property ReferenceStyle As Model.ReferenceStyle
    Public ReadOnly Property DefaultStyle As New Appearance
    Public ReadOnly Property Columns As New ColumnCollection With {.Sheet = Me}
    Public ReadOnly Property Rows As New RowCollection With {.Sheet = Me}
    Public ReadOnly Property RowHeader As New SheetHeader With {.Sheet = Me}
    Public ReadOnly Property ColumnHeader As New SheetHeader With {.Sheet = Me, .IsColumn = True}

    Public ReadOnly Property Cells(ByVal Row As Integer, ByVal Col As Integer) As Cell
      Get
        Dim k As Long = Row * 65536L + Col
        If Not _Cells.ContainsKey(k) Then _Cells(k) = New Cell
        Return _Cells(k)
      End Get
    End Property

    ' Rows or columns from At on move by N (N < 0: the -N from At are removed).
    Friend Sub Move(ByVal ByRow As Boolean, ByVal At As Integer, ByVal N As Integer)
      Dim nd As New Dictionary(Of Long, Cell)
      For Each kv In _Cells
        Dim r As Long = kv.Key \ 65536L, c As Long = kv.Key Mod 65536L, i As Long = If(ByRow, r, c)
        If N < 0 AndAlso i >= At AndAlso i < At - N Then Continue For
        If i >= At Then i += N
        nd(If(ByRow, i * 65536L + c, r * 65536L + i)) = kv.Value
      Next
      _Cells = nd
    End Sub
  End Class

  Public Class SheetViewCollection
    Inherits List(Of SheetView)
  End Class

  Public Class SheetSkin
    Public ReadOnly Name As String
    Public Sub New(ByVal Name As String)
      Me.Name = Name
    End Sub
    Public Sub Apply(ByVal Spread As FpSpread)
      Spread.CssClass = "FpSpread " & Name
    End Sub
  End Class

  Public NotInheritable Class DefaultSkins
    Public Shared ReadOnly Classic As New SheetSkin("Classic")
  End Class

  ''' <summary>Renders the active sheet as a table: a header row, then each row's cells painted by their column's cell type.</summary>
  Public Class FpSpread
    Inherits WebControl
    ''' <summary>
    ''' No command bar is drawn whatever Visible holds; FarPoint Spread shows its command buttons
    ''' when it is visible.
    ''' </summary>
    Public ReadOnly Property CommandBar As New CommandBarInfo
    Public ReadOnly Property Sheets As New SheetViewCollection
    Public Property ActiveSheetViewIndex As Integer

    Public Sub New()
      MyBase.New(HtmlTextWriterTag.Div)
      Sheets.Add(New SheetView)
    End Sub

    Public ReadOnly Property ActiveSheetView As SheetView
      Get
        Return Sheets(ActiveSheetViewIndex)
      End Get
    End Property

    Public Sub Reset()
      Sheets.Clear()
      ActiveSheetViewIndex = 0
      CommandBar.Visible = True
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
      MyBase.OnPreRender(e)
      Controls.Clear()
      If Sheets.Count = 0 Then Return
      Dim S As SheetView = ActiveSheetView, T As New Table With {.CssClass = "FpSheet"}
      Controls.Add(T)
      Dim H As New TableHeaderRow
      T.Rows.Add(H)
      For c As Integer = 0 To S.Columns.Count - 1
        H.Cells.Add(New TableHeaderCell With {.Text = HttpUtility.HtmlEncode(S.ColumnHeader.Cells(0, c).Text), .Width = Unit.Pixel(S.Columns(c).Width), .Visible = S.Columns(c).Width > 0})
      Next
      For r As Integer = 0 To S.Rows.Count - 1
        Dim TR As New TableRow
        T.Rows.Add(TR)
        For c As Integer = 0 To S.Columns.Count - 1
          Dim TC As New TableCell With {.Visible = S.Columns(c).Width > 0}
          TR.Cells.Add(TC)
          Dim CT As BaseCellType = If(S.Columns(c).CellType, New TextCellType)
          TC.Controls.Add(CT.PaintCell(r & "," & c, TC, S.DefaultStyle, New Inset, If(S.Cells(r, c).Value, S.Cells(r, c).Text), False))
        Next
      Next
    End Sub
  End Class

  ' --- cell types: each paints a cell's value as a control ---
  <Serializable>
  Public MustInherit Class BaseCellType
    Public Property CssClass As String = ""
    Protected Overridable Function Format(ByVal value As Object) As String
      Return Convert.ToString(value, CultureInfo.CurrentCulture)
    End Function
    Public Overridable Function PaintCell(ByVal id As String, ByVal parent As TableCell, ByVal style As Appearance, ByVal margin As Inset, ByVal value As Object, ByVal upperLevel As Boolean) As Control
      Return New Label With {.Text = HttpUtility.HtmlEncode(Format(value)), .CssClass = CssClass}
    End Function
  End Class

  <Serializable> Public Class LabelCellType : Inherits BaseCellType : End Class
  <Serializable> Public Class IntegerCellType : Inherits BaseCellType : End Class
  <Serializable> Public Class DoubleCellType : Inherits BaseCellType : End Class

  <Serializable>
  Public Class TextCellType
    Inherits BaseCellType
    Public Property AllowWrap As Boolean
    Public Property Multiline As Boolean
    Public Overrides Function PaintCell(ByVal id As String, ByVal parent As TableCell, ByVal style As Appearance, ByVal margin As Inset, ByVal value As Object, ByVal upperLevel As Boolean) As Control
      ' Text typed into the box is never read back into the sheet's cells on postback, whereas
      ' FarPoint Spread posts edits back to the cells.
      Return New TextBox With {.Text = Format(value), .CssClass = CssClass, .TextMode = If(Multiline, TextBoxMode.MultiLine, TextBoxMode.SingleLine), .Wrap = AllowWrap}
    End Function
  End Class

  <Serializable>
  Public Class CheckBoxCellType
    Inherits BaseCellType
    Public Overrides Function PaintCell(ByVal id As String, ByVal parent As TableCell, ByVal style As Appearance, ByVal margin As Inset, ByVal value As Object, ByVal upperLevel As Boolean) As Control
      Dim b As Boolean
      Return New CheckBox With {.Checked = Boolean.TryParse(Format(value), b) AndAlso b, .CssClass = CssClass}
    End Function
  End Class

  <Serializable>
  Public Class CurrencyCellType
    Inherits BaseCellType
    Public Property NumberFormat As NumberFormatInfo = NumberFormatInfo.CurrentInfo
    Public Property FixedPoint As Boolean
    Protected Overrides Function Format(ByVal value As Object) As String
      Dim d As Double
      If Not Double.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Any, CultureInfo.InvariantCulture, d) Then Return ""
      Return d.ToString(If(FixedPoint, "C", "C0"), NumberFormat)
    End Function
  End Class

  <Serializable>
  Public Class ListBoxCellType
    Inherits BaseCellType
    Public Property Items As String() = {}
    Protected Overridable Function NewList() As ListControl
      Return New ListBox
    End Function
    Public Overrides Function PaintCell(ByVal id As String, ByVal parent As TableCell, ByVal style As Appearance, ByVal margin As Inset, ByVal value As Object, ByVal upperLevel As Boolean) As Control
      Dim L As ListControl = NewList()
      L.CssClass = CssClass
      For Each s As String In If(Items, {}) : L.Items.Add(New ListItem(s) With {.Selected = s = Format(value)}) : Next
      Return L
    End Function
  End Class

  <Serializable>
  Public Class ComboBoxCellType
    Inherits ListBoxCellType
    Public Property ShowButton As Boolean
    Protected Overrides Function NewList() As ListControl
      Return New DropDownList
    End Function
  End Class

  <Serializable>
  Public Class ButtonCellType
    Inherits BaseCellType
    Public Property ButtonType As ButtonType
    Public Property ImageUrl As String = ""
    Public Property OnClientClick As String = ""
    Public Property Text As String = ""
    Public Overrides Function PaintCell(ByVal id As String, ByVal parent As TableCell, ByVal style As Appearance, ByVal margin As Inset, ByVal value As Object, ByVal upperLevel As Boolean) As Control
      Dim B As WebControl
      Select Case ButtonType
        Case ButtonType.ImageButton : B = New ImageButton With {.ImageUrl = ImageUrl, .OnClientClick = OnClientClick}
        Case ButtonType.LinkButton : B = New LinkButton With {.Text = HttpUtility.HtmlEncode(Text), .OnClientClick = OnClientClick}
        Case Else : B = New Button With {.Text = Text, .OnClientClick = OnClientClick}
      End Select
      B.ID = "b" & Replace(id, ",", "_")
      B.CssClass = CssClass
      Return B
    End Function
  End Class

End Namespace

Namespace FarPoint.Web.Spread.Extender
  ''' <summary>A text cell with the settings of its suggestion list (the list itself comes from the page's service).</summary>
  <Serializable>
  Public Class AutoCompleteCellType
    Inherits TextCellType
    Public Property ServiceMethod As String = ""
    Public Property ServicePath As String = ""
    Public Property CompletionSetCount As Integer = 10
    Public Property MinimumPrefixLength As Integer = 1
    Public Property CompletionInterval As Integer = 1000
    Public Property EnableCaching As Boolean
    Public Property OnClientItemSelected As String = ""
    Public Property OnClientPopulating As String = ""
    Public Property OnClientPopulated As String = ""
    Public Overrides Function PaintCell(ByVal id As String, ByVal parent As TableCell, ByVal style As Appearance, ByVal margin As Inset, ByVal value As Object, ByVal upperLevel As Boolean) As Control
      ' Only the service path and method go out, as data attributes; the count, prefix length,
      ' interval, caching and client event settings are not rendered, unlike FarPoint's extender
      ' cell, which drives an AJAX suggestion list with them.
      Dim T As TextBox = MyBase.PaintCell(id, parent, style, margin, value, upperLevel)
      T.Attributes("data-servicepath") = ServicePath
      T.Attributes("data-servicemethod") = ServiceMethod
      Return T
    End Function
  End Class
End Namespace
