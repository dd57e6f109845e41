' Builds a FarPoint web spreadsheet from two DataTables: one row per column definition (header
' text, database field, width, read-only flag, editor kind and its option strings) and one row per
' data record. PopulateSpread lays out the columns while it fills the first record, asks
' GetCellType for each column's editor, and writes every record's values. It also returns
' comma-joined, quoted lists of field names and first-column keys through its ByRef arguments.
' Button columns get a generated JavaScript function, which JSButtonCellType registers again
' whenever such a cell is painted. The remaining public functions build a module key from a prefix
' and a record type, and pass it to modMainTblCols for column metadata and access checks.
Imports FarPoint.Web.Spread
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Module modMainTblCol

#Region "Populate Spread Data"
    ''' <summary>
    ''' ColNames and Keys are appended to rather than replaced, so callers pass them empty; the
    ''' leading separator is stripped only at the end. Only sheet 0 is configured and filled,
    ''' whether it is freshly added or already present when AddNewSheet is False.
    ''' </summary>
    Public Sub PopulateSpread(ByVal FPS As FpSpread, dtCols As DataTable, dtItems As DataTable, Optional SheetName As String = Nothing, Optional ByRef ColNames As String = Nothing, Optional ByRef Keys As String = Nothing, Optional FontName As String = "Arial", Optional HeaderFontSize As Integer = 11, Optional CellFontSize As Integer = 10, Optional AddNewSheet As Boolean = True)
        Dim dbColName As String = ""
        Dim item As String = ""
        Dim asPos As Integer = 0
        Dim CommandBarVisible As Boolean

        asPos = 0
        ' Reset returns the control to its defaults, so the command bar's visibility is read first
        ' and written back after a single new sheet is added.
        If AddNewSheet Then
            CommandBarVisible = FPS.CommandBar.Visible
            FPS.Reset()
            FPS.Sheets.Add(New SheetView())
            FPS.CommandBar.Visible = CommandBarVisible
        End If
        With FPS.Sheets(0)
            If Len(SheetName) > 0 Then .SheetName = SheetName
            .AutoPostBack = False
            .AutoCalculation = True
            ' Existing columns and rows are removed so a reused sheet starts empty; every call
            ' applies R1C1 references and a 1000-row page size.
            .Columns.Remove(0, .Columns.Count)
            .Rows.Remove(0, .Rows.Count)
            .PageSize = 1000
            .ReferenceStyle = FarPoint.Web.Spread.Model.ReferenceStyle.R1C1
            .DefaultStyle.Font.Name = FontName
            .DefaultStyle.Font.Size = CellFontSize
            .RowHeader.DefaultStyle.Font.Name = FontName
            .RowHeader.DefaultStyle.Font.Size = HeaderFontSize
            .ColumnHeader.DefaultStyle.Font.Name = FontName
            .ColumnHeader.DefaultStyle.Font.Size = HeaderFontSize
            'Display Items
            For row = 0 To dtItems.Rows.Count - 1
                .Rows.Add(row, 1)
                item = ""
                For col = 0 To dtCols.Rows.Count - 1
                    If row = 0 Then
                        .Columns.Add(col, 1)
                        .ColumnHeader.Cells(0, col).Text = NZStr(dtCols.Rows(col)("UIColName"))
                        dbColName = NZStr(dtCols.Rows(col)("DBColName"))
                        ' An aliased expression keeps only the alias as the data field, e.g.
                        ' "t.FirstName AS Name" gives asPos 12 and Mid from 16 yields "Name"; only
                        ' the uppercase " AS " is matched, and the last occurrence wins.
                        asPos = InStrRev(dbColName, " AS ")
                        If asPos > 0 Then dbColName = Mid(dbColName, asPos + 4)
                        .Columns(col).DataField = dbColName
                        ColNames = ColNames & ", " & "'" & dbColName & "'"
                        .Columns(col).Locked = NZBool(dtCols.Rows(col)("ReadOnly"))
                        .Columns(col).Width = NZInt(dtCols.Rows(col)("UIColWidth"))
                        ' The CSS class string is ColKey, then RO or E by the locked flag, then
                        ' OtherData1 when present, e.g. key 7 on a read-only column with no extra
                        ' data gives "7 RO". Button columns also use this string to name their
                        ' script.
                        .Columns(col).CellType = GetCellType(FPS, NZStr(dtCols.Rows(col)("ColKey")) & " " & IIf(.Columns(col).Locked, "RO", "E") & IIf(Len(NZStr(dtCols.Rows(col)("OtherData1"))) > 0, " " & NZStr(dtCols.Rows(col)("OtherData1")), ""), NZStr(dtCols.Rows(col)("UIEditControl")), NZStr(dtCols.Rows(col)("UIEditControlData")), NZStr(dtCols.Rows(col)("UIEditControlData2")), NZStr(dtCols.Rows(col)("UIEditControlData3")), NZStr(dtCols.Rows(col)("UIEditControlData4")))
                        ' A width of 0 makes the column fixed and removes it from tab order.
                        .Columns(col).Resizable = (.Columns(col).Width <> 0)
                        .Columns(col).TabStop = .Columns(col).Resizable
                    End If

                    ' The key reported for each record is its value in the first column's data
                    ' field.
                    If col = 0 Then item = NZStr(dtItems.Rows(row)(.Columns(col).DataField))

                    If Len(.Columns(col).DataField) > 0 Then
                        ' The editor code is compared here as written, while GetCellType
                        ' lowercases it. Numeric and checkbox kinds store typed values, with 0 or
                        ' False for missing data; list kinds set only the display text.
                        Select Case NZStr(dtCols.Rows(col)("UIEditControl"))
                            Case "int"
                                .Cells(row, col).Value = NZInt(dtItems.Rows(row)(.Columns(col).DataField), 0)
                            Case "dbl"
                                .Cells(row, col).Value = NZDbl(dtItems.Rows(row)(.Columns(col).DataField), 0.0)
                            Case "cbx"
                                .Cells(row, col).Value = NZBool(dtItems.Rows(row)(.Columns(col).DataField), False)
                            Case "cur"
                                .Cells(row, col).Value = NZDbl(dtItems.Rows(row)(.Columns(col).DataField), 0.0)
                            Case "dt"
                                ' Dates are stored as text in day, abbreviated month, year and
                                ' 24-hour time form; values that are not dates leave the cell
                                ' empty.
                                If IsDate(dtItems.Rows(row)(.Columns(col).DataField)) Then .Cells(row, col).Value = Format(NZDate(dtItems.Rows(row)(.Columns(col).DataField)), "d MMM yyyy HH:mm:ss")
                            Case "lbx"
                                .Cells(row, col).Text = NZStr(dtItems.Rows(row)(.Columns(col).DataField))
                            Case "ddl"
                                .Cells(row, col).Text = NZStr(dtItems.Rows(row)(.Columns(col).DataField))
                            Case Else
                                .Cells(row, col).Value = NZStr(dtItems.Rows(row)(.Columns(col).DataField))
                        End Select
                    End If
                Next
                Keys = Keys & ", " & "'" & item & "'"
            Next
        End With
        ' Removes the separator added before the first entry, e.g. ", 'ID', 'Name'" becomes "'ID',
        ' 'Name'".
        ColNames = Mid(ColNames, IIf(Left(ColNames, 2) = ", ", 3, 1))
        Keys = Mid(Keys, IIf(Left(Keys, 2) = ", ", 3, 1))
        ' The Classic skin is applied last, after all columns and cells exist.
        DefaultSkins.Classic.Apply(FPS)
    End Sub
    ''' <summary>
    ''' Picks the editor from the lowercased UIEditControl; unknown or empty codes fall through to a
    ''' plain text cell. Every branch sets CssClass to the given class followed by
    ''' UIEditControlData4, trimmed, e.g. "7 E" and " wide" give "7 E wide".
    ''' </summary>
    Private Function GetCellType(FPS As FpSpread, CssClass As String, UIEditControl As String, Optional UIEditControlData As String = Nothing, Optional UIEditControlData2 As String = Nothing, Optional UIEditControlData3 As String = Nothing, Optional UIEditControlData4 As String = Nothing) As BaseCellType
        Select Case LCase(UIEditControl)
            Case "int"
                GetCellType = New IntegerCellType()
                CType(GetCellType, IntegerCellType).CssClass = Trim(CssClass & " " & LTrim(UIEditControlData4))
            Case "dbl"
                GetCellType = New DoubleCellType()
                CType(GetCellType, DoubleCellType).CssClass = Trim(CssClass & " " & LTrim(UIEditControlData4))
            Case "cbx"
                GetCellType = New CheckBoxCellType()
                CType(GetCellType, CheckBoxCellType).CssClass = Trim(CssClass & " " & LTrim(UIEditControlData4))
            Case "ddl"
                GetCellType = New ComboBoxCellType()
                With CType(GetCellType, ComboBoxCellType)
                    ' A pipe list in UIEditControlData takes priority, e.g. "Open|Closed" gives
                    ' two items. Otherwise UIEditControlData2 is run as SQL, and the first column
                    ' of each returned row becomes an item; Items stays unset when the call does
                    ' not return a positive count.
                    If Len(UIEditControlData) > 0 Then
                        .Items = Split(UIEditControlData, "|")
                    ElseIf Len(UIEditControlData2) > 0 Then
                        Dim DT As New DataTable
                        Dim strError As String = ""
                        If ExecSQLDR(UIEditControlData2, DT, , , strError) > 0 Then
                            Dim itemList As New List(Of String)
                            For Each DR As DataRow In DT.Rows
                                itemList.Add(NZStr(DR(0)))
                            Next
                            .Items = itemList.ToArray
                        End If
                    End If
                    ' Whether the drop-down button shows is read from UIEditControlData3.
                    .ShowButton = NZBool(UIEditControlData3)
                    .CssClass = Trim(CssClass & " " & LTrim(UIEditControlData4))
                End With
            Case "cur" 'currency format
                GetCellType = New CurrencyCellType()
                ' The defaults are a $ symbol with four fixed decimals. UIEditControlData2 may
                ' override them with s= and dd= pairs, e.g. "s=R|dd=2" gives R and two decimals. A
                ' pair whose value itself contains = splits into more than two parts and is
                ' ignored.
                Dim nfi As New System.Globalization.NumberFormatInfo
                nfi.CurrencySymbol = "$"
                nfi.CurrencyDecimalDigits = 4
                nfi.CurrencyDecimalSeparator = "."
                nfi.CurrencyGroupSeparator = ","

                Dim data() As String = Split(UIEditControlData2, "|")
                For Each i As String In data
                    Dim j As String() = Split(i, "=")
                    If j.Length = 2 Then
                        Select Case LCase(j(0))
                            Case "s"
                                nfi.CurrencySymbol = j(1)
                            Case "dd"
                                nfi.CurrencyDecimalDigits = NZInt(j(1))
                                'Add any other format below
                        End Select
                    End If
                Next
                With CType(GetCellType, CurrencyCellType)
                    .NumberFormat = nfi 'Setting the symbol and max digit
                    .FixedPoint = True 'format with fixed number of decimal digits
                    .CssClass = Trim(CssClass & " " & LTrim(UIEditControlData4))
                End With

            Case "lbl"
                GetCellType = New LabelCellType()
                CType(GetCellType, LabelCellType).CssClass = Trim(CssClass & " " & LTrim(UIEditControlData4))
            Case "btn"
                GetCellType = New ButtonCellType()
                CType(GetCellType, ButtonCellType).CssClass = Trim(CssClass & " " & LTrim(UIEditControlData4))
            Case "lbx"
                GetCellType = New ListBoxCellType()
                With CType(GetCellType, ListBoxCellType)
                    ' Items follow the same rules as the ddl branch: the pipe list first, then the
                    ' first column of the SQL result.
                    If Len(UIEditControlData) > 0 Then
                        .Items = Split(UIEditControlData, "|")
                    ElseIf Len(UIEditControlData2) > 0 Then
                        Dim DT As New DataTable
                        Dim strError As String = ""
                        If ExecSQLDR(UIEditControlData2, DT, , , strError) > 0 Then
                            Dim itemList As New List(Of String)
                            For Each DR As DataRow In DT.Rows
                                itemList.Add(NZStr(DR(0)))
                            Next
                            .Items = itemList.ToArray
                        End If
                    End If
                    .CssClass = Trim(CssClass & " " & LTrim(UIEditControlData4))
                End With
            Case "actb"
                GetCellType = New FarPoint.Web.Spread.Extender.AutoCompleteCellType()
                With CType(GetCellType, FarPoint.Web.Spread.Extender.AutoCompleteCellType)
                    ' Suggestions come from GetCompletionList at the service path in
                    ' UIEditControlData. UIEditControlData2 sets how many come back, or 10 when it
                    ' is not numeric. Lookups start after one typed character, with a one-second
                    ' interval and no caching.
                    .ServiceMethod = "GetCompletionList"
                    .ServicePath = UIEditControlData
                    If IsNumeric(UIEditControlData2) Then .CompletionSetCount = NZInt(UIEditControlData2) Else .CompletionSetCount = 10
                    .MinimumPrefixLength = 1
                    .CompletionInterval = 1000
                    .EnableCaching = False
                    .OnClientItemSelected = "function (s, args) {s._element.value = args.get_value();}" 'When You select a value
                    ' While suggestions load, a wait image from the current skin shows at the
                    ' right of the input. Once they arrive, the completion list is sized to the
                    ' spread's client width less 50 pixels.
                    .OnClientPopulating = "function (s, args) {$(s._element).css('background-image', 'url(" & IGWebAppSecure.Main.GetCurrentSkinPath & "/images/wait.gif)');$(s._element).css('background-repeat', 'no-repeat');$(s._element).css('background-position', 'right');}" 'When loading
                    .OnClientPopulated = "function (s, args) {$(s._element).css('background-image', 'none');$('ul[id$=""_AutoCompleteExtender_completionListElem""]').width($('#" & FPS.ClientID & "').width() - 50);}" 'When loaded
                    .CssClass = Trim(CssClass & " " & LTrim(UIEditControlData4))
                End With
            Case "mtxt"
                GetCellType = New TextCellType()
                With CType(GetCellType, TextCellType)
                    .AllowWrap = True
                    .Multiline = True
                    .CssClass = Trim(CssClass & " " & LTrim(UIEditControlData4))
                End With
            Case "ribn", "rbtn", "rlbn"
                'Display text input with cell button
                Dim modulePopup As String
                ' The class string names the JavaScript function, with spaces made underscores,
                ' e.g. "7 E" gives jsbct7_E, so columns sharing a class share one function.
                Dim jsButtonName As String = Replace(CssClass, " ", "_")
                GetCellType = New JSButtonCellType
                With CType(GetCellType, JSButtonCellType)
                    Select Case LCase(UIEditControl)
                        Case "ribn"
                            .ButtonType = FarPoint.Web.Spread.ButtonType.ImageButton
                            .ImageUrl = UIEditControlData3
                        Case "rbtn"
                            .ButtonType = FarPoint.Web.Spread.ButtonType.PushButton
                        Case "rlbn"
                            .ButtonType = FarPoint.Web.Spread.ButtonType.LinkButton
                    End Select
                    modulePopup = UIEditControlData
                    Dim width As Integer, height As Integer, popup As Boolean, resizeable As Boolean, canResize As Boolean, scrollable As Boolean, statusBar As Boolean, queryCol As Integer
                    height = 0
                    width = 0
                    popup = False
                    resizeable = False
                    canResize = False
                    scrollable = False
                    statusBar = False
                    queryCol = 0
                    ' Options in UIEditControlData2 are key=value pairs split on the first = only,
                    ' e.g. "w=600|h=400|qc=2". Unknown keys are skipped, and missing keys keep
                    ' their zero or False defaults.
                    For Each i As String In Split(UIEditControlData2, "|")
                        Dim j As String() = Split(i, "=", 2)
                        If j.Length = 2 Then
                            Select Case LCase(j(0))
                                Case "h" : height = NZInt(j(1), 0)
                                Case "w" : width = NZInt(j(1), 0)
                                Case "p" : popup = NZBool(j(1), False)
                                Case "rd" : resizeable = NZBool(j(1), False)
                                Case "rs" : canResize = NZBool(j(1), False)
                                Case "sc" : scrollable = NZBool(j(1), False)
                                Case "sb" : statusBar = NZBool(j(1), False)
                                Case "qc" : queryCol = NZInt(j(1), 0)
                            End Select
                        End If
                    Next
                    'Add popup window
                    .OnClientClick = "jsbct" & jsButtonName & "(this.id);return false;"
                    .CssClass = Trim(CssClass & " " & LTrim(UIEditControlData4))
                    ' The generated function removes the spread's client id and underscore from
                    ' the clicked element's id and reads the row from the comma-separated
                    ' remainder. It then opens the URL in UIEditControlData, with backslashes and
                    ' quotes escaped, followed by that row's value in column queryCol. The target
                    ' is a named popup when p is set, otherwise the current window.
                    Dim jsCode As String = "function jsbct" & jsButtonName & "(id) {" & "var ids = id.replace(/" & FPS.ClientID & "\_/gi,'');" & "var rc = ids.split(',');" & "if (rc.length>1) {" & "var fps = FpSpread('" & FPS.ClientID & "');" & "var row = rc[0];" & Replace(IGWebAppSecure.Main.JSPopupWindowCall("{{URL}}", IIf(popup, "jsbct" & jsButtonName & "_popup", "_self"), width, height, canResize, scrollable, statusBar, True), "'{{URL}}'", "'" & Replace(Replace(modulePopup, "\", "\\"), "'", "\'") & "' + fps.GetValue(row," & queryCol & ")") & "}" & "}"
                    .ClientScript = jsCode
                    ' Registration is keyed by page type and function name, so several columns or
                    ' calls with the same name emit the block once.
                    FPS.Page.ClientScript.RegisterClientScriptBlock(FPS.Page.GetType, "jsbct" & jsButtonName, jsCode, True)
                End With
            Case Else
                GetCellType = New TextCellType()
                CType(GetCellType, TextCellType).CssClass = Trim(CssClass & " " & LTrim(UIEditControlData4))
        End Select
    End Function

    ''' <summary>
    ''' A button cell that carries its generated script in ClientScript; being Serializable, that
    ''' field is serialized with the cell type.
    ''' </summary>
    <Serializable>
    Private Class JSButtonCellType
        Inherits ButtonCellType
        Friend ClientScript As String
        Public Overrides Function PaintCell(ByVal id As String, ByVal parent As System.Web.UI.WebControls.TableCell, ByVal style As FarPoint.Web.Spread.Appearance, ByVal margin As FarPoint.Web.Spread.Inset, ByVal value As Object, ByVal upperLevel As Boolean) As Control
            Dim jsButtonName As String = Replace(CssClass, " ", "_")
            ' The id is parsed as row,col, and the parent chain is walked upward until an FpSpread
            ' is reached; the loop has no other exit.
            Dim RowCol As String() = Split(id, ",")
            Dim Row As Integer = CInt(RowCol(0)), Col As Integer = CInt(RowCol(1))
            Dim objParent As Object = parent
            Do Until TypeOf (objParent) Is FarPoint.Web.Spread.FpSpread : objParent = objParent.Parent() : Loop
            Dim FPS = CType(objParent, FarPoint.Web.Spread.FpSpread)
            ' Non-image buttons take their caption from the cell's current text on the active
            ' sheet.
            If ButtonType <> FarPoint.Web.Spread.ButtonType.ImageButton Then Text = FPS.ActiveSheetView.Cells(Row, Col).Text
            ' The script is registered again under the same key GetCellType uses, so it is on the
            ' page whenever such a cell renders.
            If Len(ClientScript) > 0 Then FPS.Page.ClientScript.RegisterClientScriptBlock(FPS.Page.GetType, "jsbct" & jsButtonName, ClientScript, True)
            FPS = Nothing
            Return MyBase.PaintCell(id, parent, style, margin, value, upperLevel)
        End Function
    End Class

    ''' <summary>
    ''' Combines the prefix and record type with GetModuleKey and returns the answer from
    ''' modMainTblCols unchanged.
    ''' </summary>
    Public Function CheckModuleTableColAccessControl(ModulePrefix As String, RecType As String, ColKey As Integer, Permission As Integer) As Boolean
        Dim ModKey As String = GetModuleKey(ModulePrefix, RecType)
        Return modMainTblCols.CheckModuleTableColAccess(ModKey, ColKey, Permission)
    End Function
    ''' <summary>
    ''' Both DT and DbColNames are filled by modMainTblCols for the composed key, and its return
    ''' value is passed back as is.
    ''' </summary>
    Public Function GetModuleTableColsAndNames(ByRef DT As DataTable, ModulePrefix As String, RecType As String, Optional ByRef DbColNames As String = Nothing, Optional IncludeDisabledDBColNames As Boolean = False, Optional ByRef strError As String = Nothing) As Integer
        Dim ModKey As String = GetModuleKey(ModulePrefix, RecType)
        Return modMainTblCols.GetModuleTableColsAndNames(ModKey, IncludeDisabledDBColNames, DT, DbColNames, strError)
    End Function
    Public Function GetModuleTableCols(ByRef DT As DataTable, ModulePrefix As String, RecType As String, Optional ByRef strError As String = Nothing) As Integer
        ' DT is cleared before the call and an empty names string is passed, so only the table
        ' result reaches the caller.
        DT = Nothing
        Dim ModKey As String = GetModuleKey(ModulePrefix, RecType)
        Return modMainTblCols.GetModuleTableColsAndNames(ModKey, False, DT, "", strError)
    End Function
    ''' <summary>
    ''' Passes Nothing for the table and returns only the names string, which is empty if the call
    ''' fills nothing.
    ''' </summary>
    Public Function GetModuleTableDBColNames(ModulePrefix As String, RecType As String, Optional IncludeDisabledField As Boolean = False, Optional ByRef strError As String = Nothing) As String
        Dim ModKey As String = GetModuleKey(ModulePrefix, RecType)
        Dim DbColNames As String = ""
        modMainTblCols.GetModuleTableColsAndNames(ModKey, IncludeDisabledField, Nothing, DbColNames, strError)
        Return DbColNames
    End Function
    ''' <summary>
    ''' Looks up the update type of one field under the composed module key.
    ''' </summary>
    Public Function GetModuleFieldUpdateDBType(ModulePrefix As String, RecType As String, FieldName As String) As String
        Dim ModKey As String = GetModuleKey(ModulePrefix, RecType)
        Return modMainTblCols.GetModuleFieldUpdateDBType(ModKey, FieldName)
    End Function
    ''' <summary>
    ''' Counts calls in the caller's counter and reports a loop on the iTries-th call, e.g. with the
    ''' default 3 the first two calls return False and the third appends the message, resets the
    ''' counter to 0 and returns True.
    ''' </summary>
    Friend Function IsInfiniteLoop(ByRef iCounter As Integer, Optional ByRef strError As String = Nothing, Optional ByVal iTries As Integer = 3) As Boolean
        iCounter = iCounter + 1
        If iCounter >= iTries Then
            strError = strError & "Infinite loop detected. Please contact the programmer immediately!<br>"
            iCounter = 0
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Joins prefix and record type with exactly one dot, e.g. "INV" and "PO" give "INV.PO", and
    ''' "INV." and "PO" also give "INV.PO" because the doubled dot is collapsed.
    ''' </summary>
    Private Function GetModuleKey(ModulePrefix As String, RecType As String) As String
        Return Replace(ModulePrefix & ".", "..", ".") & RecType
    End Function
#End Region


End Module
