' Stand-in for Peter Blum's PetersDateCon.Data.DGPaging2 (the namespace ImportDetails imports, with its class and Paging): pages a DataGrid with SQL (a COUNT query and an ORDER BY …
' OFFSET … FETCH page query built from its parts, on the application's AppConnectionString) and drives the paging
' controls inside the panel it is given: cmbPage (one item per page), FirstPage … LastPage, lblTotalPages, lblResultCount.
Imports System.Configuration
Imports System.Data.SqlClient

Namespace PetersDateCon.Data.DGPaging2
    Public Enum Paging
        RegenPagingAndGrid
        RegenGridOnly
        GotoFirstPage
        GotoPrevPage
        GotoNextPage
        GotoLastPage
    End Enum

    Public Class DGPaging2

        Public strFields As String = "*", strFrom As String = "", strWhere As String = "", strKeyField As String = "", strOrderBy As String = ""
        Private ReadOnly Grid As DataGrid, Pnl As Panel, ErrLabel As Label

        Public Sub New(ByVal dg As DataGrid, ByVal pnlPaging As Panel, ByVal lblError As Label)
            Grid = dg : Pnl = pnlPaging : ErrLabel = lblError
        End Sub

        Private Function FromWhere() As String
            Return " FROM " & strFrom & If(Len(Trim(strWhere)) > 0, " WHERE " & strWhere, "")
        End Function

        ' strOrderBy, then the key field, so that pages neither overlap nor skip rows.
        Public Function GetAllDataSQL() As String
            Dim o As String() = {strOrderBy, strKeyField}.Where(Function(x) Len(Trim(x)) > 0).Distinct(StringComparer.OrdinalIgnoreCase).ToArray()
            Return "SELECT " & strFields & FromWhere() & If(o.Length > 0, " ORDER BY " & String.Join(", ", o), "")
        End Function

        Private Function Fill(ByVal SQL As String) As DataTable
            Dim DT As New DataTable
            Using da As New SqlDataAdapter(SQL, ConfigurationManager.ConnectionStrings("AppConnectionString").ConnectionString)
                da.Fill(DT)
            End Using
            Return DT
        End Function

        Private Function Ctl(ByVal ID As String) As WebControl
            Return Pnl.FindControl(ID)
        End Function

        ' Shows a page of the rows (PageSize <= 0: the grid's PageSize; AllRows: all in one page); lblError shows when there are none.
        Public Sub GenGrid(ByVal PagingOpt As Paging, ByVal AllRows As Boolean, ByVal PageSize As Integer)
            Dim cmb As DropDownList = Ctl("cmbPage")
            Dim Size As Integer = If(PageSize > 0, PageSize, Grid.PageSize)
            If PagingOpt = Paging.RegenPagingAndGrid OrElse cmb.Items.Count = 0 Then
                Dim Rows As Integer = CInt(Fill("SELECT COUNT(*)" & FromWhere()).Rows(0)(0))
                Dim Pages As Integer = If(AllRows, 1, Math.Max(1, (Rows + Size - 1) \ Size))
                cmb.Items.Clear()
                For i As Integer = 1 To Pages : cmb.Items.Add(CStr(i)) : Next
                CType(Ctl("lblTotalPages"), Label).Text = "of " & Pages
                CType(Ctl("lblResultCount"), Label).Text = Rows & " record(s)"
            End If
            Dim Last As Integer = cmb.Items.Count - 1
            Select Case PagingOpt
                Case Paging.RegenPagingAndGrid, Paging.GotoFirstPage : cmb.SelectedIndex = 0
                Case Paging.GotoPrevPage : cmb.SelectedIndex = Math.Max(0, cmb.SelectedIndex - 1)
                Case Paging.GotoNextPage : cmb.SelectedIndex = Math.Min(Last, cmb.SelectedIndex + 1)
                Case Paging.GotoLastPage : cmb.SelectedIndex = Last
            End Select
            Dim DT As DataTable = Fill(GetAllDataSQL() & If(AllRows, "", " OFFSET " & cmb.SelectedIndex * Size & " ROWS FETCH NEXT " & Size & " ROWS ONLY"))
            Grid.DataSource = DT
            Grid.DataBind()
            Grid.Visible = DT.Rows.Count > 0
            Pnl.Visible = Grid.Visible
            ErrLabel.Visible = Not Grid.Visible
            Ctl("FirstPage").Enabled = cmb.SelectedIndex > 0
            Ctl("PrevPage").Enabled = cmb.SelectedIndex > 0
            Ctl("NextPage").Enabled = cmb.SelectedIndex < Last
            Ctl("LastPage").Enabled = cmb.SelectedIndex < Last
        End Sub
    End Class
End Namespace
