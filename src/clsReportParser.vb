''' <summary>
''' Expands a text template against database query results. Entry points reset three hashtables and
''' store the nine parameters and output flags in fields. ParseDataSets then cuts the
''' &lt;!--&lt;Init&gt;--&gt; blocks out of the text and records each named query in HTSQL.
''' ParseTextMain expands repeaters first, then visibility blocks, then {{table.column|...}} data
''' tags. GetData2 resolves each tag and calls QueryDB the first time a table is needed; QueryDB
''' fills HTData and HTDataCurRow, and repeaters move the current row through SetCurRow. QueriesRun
''' is never reset, so it accumulates across calls on the same instance.
''' </summary>
Class clsReportParser

	Enum DBType
		DBString = 1
		DBStringN = 2
		DBDate = 3
		DBDateTime = 4
		DBShortDateTime = 5
		DBNumeric = 6
	End Enum

	''' <summary>
	''' Bit values combined per tag in GetData2. A tag's eighth pipe field overrides the instance
	''' defaults, e.g. 5 means HtmlEncode plus BlankAddSpc with no line break replacement.
	''' </summary>
	<Flags()>
	Private Enum DataFlag
		HtmlEncode = 1
		ReplaceCRLF = 2
		BlankAddSpc = 4
	End Enum

	''' <summary>
	''' Query text keyed by lowercased query name, filled by ParseDataSets; the first definition of
	''' a name wins.
	''' </summary>
	Dim HTSQL As Hashtable
	''' <summary>
	''' Fetched DataTable per lowercased name; a name is added only when its query returned at least
	''' one row.
	''' </summary>
	Dim HTData As Hashtable
	''' <summary>
	''' Current row index per table, set to 0 when QueryDB loads the table and moved by SetCurRow
	''' inside repeaters.
	''' </summary>
	Dim HTDataCurRow As Hashtable
	''' <summary>
	''' P1 to P9 hold Param1 to Param9 and are read by {{global.p1}} through {{global.p9}} tags.
	''' </summary>
	Dim P1 As String
	Dim P2 As String
	Dim P3 As String
	Dim P4 As String
	Dim P5 As String
	Dim P6 As String
	Dim P7 As String
	Dim P8 As String
	Dim P9 As String
	Dim MyConnStr As String
	''' <summary>
	''' Defaults used for a tag whose flags field is absent; GetData2 combines them into a DataFlag
	''' value.
	''' </summary>
	Dim bHtmlEncode As Boolean
	Dim bReplaceCRLF As Boolean
	Dim bBlankAddSpc As Boolean
	Dim bDebugLog As Boolean
	''' <summary>
	''' Each executed SQL statement with its row count, separated by blank lines; no entry point
	''' clears it.
	''' </summary>
	Dim QueriesRun As String = ""
	Dim LogStr As String = ""

	''' <summary>
	''' Forwards with Param4 to Param9 empty, so global.p4 to global.p9 tags fall back to their tag
	''' default value.
	''' </summary>
	Public Function TransmorgifyText(ByVal InputText As String, ByVal DataConnStr As String, Optional ByVal Param1 As String = "", Optional ByVal Param2 As String = "", Optional ByVal Param3 As String = "", Optional ByVal ParamHtmlEncode As Boolean = True, Optional ByVal ParamReplaceCRLF As Boolean = True, Optional ByVal ParamBlankAddSpc As Boolean = True, Optional ByVal DebugLog As Boolean = False) As String
		Return TransmorgifyText2(InputText, DataConnStr, Param1, Param2, Param3, "", "", "", "", "", "", ParamHtmlEncode, ParamReplaceCRLF, ParamBlankAddSpc, DebugLog)
	End Function


	''' <summary>
	''' Runs one full pass, then at most three more passes while "{{" remains, because substituted
	''' values or Init blocks produced by the first pass can contain further tags.
	''' </summary>
	Public Function TransmorgifyText2(ByVal InputText As String, ByVal DataConnStr As String, Optional ByVal Param1 As String = "", Optional ByVal Param2 As String = "", Optional ByVal Param3 As String = "", Optional ByVal Param4 As String = "", Optional ByVal Param5 As String = "", Optional ByVal Param6 As String = "", Optional ByVal Param7 As String = "", Optional ByVal Param8 As String = "", Optional ByVal Param9 As String = "", Optional ByVal ParamHtmlEncode As Boolean = True, Optional ByVal ParamReplaceCRLF As Boolean = True, Optional ByVal ParamBlankAddSpc As Boolean = True, Optional ByVal DebugLog As Boolean = False) As String
		' Any error is logged, and the function returns whatever text had been assigned before the
		' failure.
		On Error GoTo ErrHandler

		' Fresh tables per call, so no query text, data or row position carries over from an
		' earlier call.
		HTData = New Hashtable
		HTDataCurRow = New Hashtable
		HTSQL = New Hashtable

		bHtmlEncode = ParamHtmlEncode
		bReplaceCRLF = ParamReplaceCRLF
		bBlankAddSpc = ParamBlankAddSpc
		bDebugLog = DebugLog

		' Empty input skips all parsing, and the String function returns Nothing.
		If (Len(InputText) > 0) Then
			MyConnStr = DataConnStr
			P1 = Param1
			P2 = Param2
			P3 = Param3
			P4 = Param4
			P5 = Param5
			P6 = Param6
			P7 = Param7
			P8 = Param8
			P9 = Param9
			' ParseDataSets must run first so HTSQL holds every query before any tag or repeater
			' asks for a table.
			TransmorgifyText2 = ParseTextMain(ParseDataSets(InputText))

			' Example: if a column value contains "{{global.p1}}", the first pass inserts that
			' literal and the second pass replaces it. The loop exits as soon as no "{{" is left.
			For i As Integer = 3 To 1 Step -1
				If (InStr(TransmorgifyText2, "{{") > 0 And i > 0) Then
					' When the output again contains an Init block, its queries are extracted
					' before parsing; names already in HTSQL keep their first definition.
					If (InStr(TransmorgifyText2, "<!--<Init>", CompareMethod.Text) > 0) Then
						'Rediscover any variable modeified in first pass and reparse
						TransmorgifyText2 = ParseTextMain(ParseDataSets(TransmorgifyText2))
					Else
						TransmorgifyText2 = ParseTextMain(TransmorgifyText2)
					End If
				Else
					Exit For
				End If
			Next
		End If

' Reached on success and from the error handler, so the tables are always released.
ExitPoint:
		If HTData IsNot Nothing Then
			HTData.Clear()
			HTData = Nothing
		End If
		If HTDataCurRow IsNot Nothing Then
			HTDataCurRow.Clear()
			HTDataCurRow = Nothing
		End If
		If HTSQL IsNot Nothing Then
			HTSQL.Clear()
			HTSQL = Nothing
		End If
		Exit Function

ErrHandler:
		DBugLog("TransmorgifyText2 Err " & CStr(Err.Number) & " " & Err.Description, SeverityLvl.ErrorNotify, True)
		GoTo ExitPoint
	End Function

	''' <summary>
	''' Same as TransmorgifyText2, but query definitions are first read from DataText. Because
	''' ParseDataSets keeps the first definition of a name, DataText's queries win over same-named
	''' ones in InputText. The text left over from DataText is discarded, and DataText is read only
	''' when InputText is non-empty.
	''' </summary>
	Public Function TransmorgifyText3(ByVal InputText As String, ByVal DataText As String, ByVal DataConnStr As String, Optional ByVal Param1 As String = "", Optional ByVal Param2 As String = "", Optional ByVal Param3 As String = "", Optional ByVal Param4 As String = "", Optional ByVal Param5 As String = "", Optional ByVal Param6 As String = "", Optional ByVal Param7 As String = "", Optional ByVal Param8 As String = "", Optional ByVal Param9 As String = "", Optional ByVal ParamHtmlEncode As Boolean = True, Optional ByVal ParamReplaceCRLF As Boolean = True, Optional ByVal ParamBlankAddSpc As Boolean = True, Optional ByVal DebugLog As Boolean = False) As String
		On Error GoTo ErrHandler

		HTData = New Hashtable
		HTDataCurRow = New Hashtable
		HTSQL = New Hashtable

		bHtmlEncode = ParamHtmlEncode
		bReplaceCRLF = ParamReplaceCRLF
		bBlankAddSpc = ParamBlankAddSpc
		bDebugLog = DebugLog

		If (Len(InputText) > 0) Then
			MyConnStr = DataConnStr
			P1 = Param1
			P2 = Param2
			P3 = Param3
			P4 = Param4
			P5 = Param5
			P6 = Param6
			P7 = Param7
			P8 = Param8
			P9 = Param9

			'Read in any LocClick stream data
			ParseDataSets(DataText)
			'Do same processing as TransmorgifyText
			TransmorgifyText3 = ParseTextMain(ParseDataSets(InputText))

			For i As Integer = 3 To 1 Step -1
				If (InStr(TransmorgifyText3, "{{") > 0 And i > 0) Then
					If (InStr(TransmorgifyText3, "<!--<Init>", CompareMethod.Text) > 0) Then
						'Rediscover any variable modeified in first pass and reparse
						TransmorgifyText3 = ParseTextMain(ParseDataSets(TransmorgifyText3))
					Else
						TransmorgifyText3 = ParseTextMain(TransmorgifyText3)
					End If
				Else
					Exit For
				End If
			Next
		End If

ExitPoint:
		If HTData IsNot Nothing Then
			HTData.Clear()
			HTData = Nothing
		End If
		If HTDataCurRow IsNot Nothing Then
			HTDataCurRow.Clear()
			HTDataCurRow = Nothing
		End If
		If HTSQL IsNot Nothing Then
			HTSQL.Clear()
			HTSQL = Nothing
		End If
		Exit Function

ErrHandler:
		DBugLog("TransmorgifyText3 Err " & CStr(Err.Number) & " " & Err.Description, SeverityLvl.ErrorNotify, True)
		GoTo ExitPoint
	End Function

	Public Function GetQueriesRun() As String
		Return QueriesRun
	End Function

	''' <summary>
	''' By default converts CRLF to &lt;BR&gt; so the log can be shown inside a page.
	''' </summary>
	Public Function GetDebugLogStr(Optional ByVal ParamReplaceCRLF As Boolean = True) As String
		If ParamReplaceCRLF Then
			Return Replace(LogStr, vbCrLf, "<BR>")
		End If
		Return LogStr
	End Function

	'Parse out all Init Sections to Populate HTSQL Hashtable
	Private Function ParseDataSets(ByVal Text As String) As String
		Dim strTopPart As String = String.Empty
		Dim strChunk As String = String.Empty
		Dim strBottomPart As String = String.Empty
		Dim intRet As Integer

		' Each iteration removes one Init block from Text. The search restarts from the beginning
		' each time because the text has been rebuilt without that block.
		While ExtractChunk(Text, "<!--<Init>", "</Init>-->", strTopPart, strChunk, strBottomPart, -1) > 0
			Text = strTopPart & strBottomPart
			If Len(strChunk) > 0 Then
				Dim strTopPart2 As String = String.Empty
				Dim strChunk2 As String = String.Empty
				Dim strBottomPart2 As String = String.Empty
				Dim strTblName As String = String.Empty
				' Inside a block, each <Query|name>sql</Query> is split at the first ">", giving
				' the query name in strTblName and the SQL in strChunk2.
				intRet = ExtractChunkVar(strChunk, "<Query|", ">", "</Query>", strTopPart2, strTblName, strChunk2, strBottomPart2, -1)
				While (intRet > 0)
					' Entries with an empty name or empty SQL are ignored, as is SQL that
					' CheckNaughtySQL flags.
					If (Len(strTblName) > 0) And (Len(strChunk2) > 0) And Not CheckNaughtySQL(strChunk2, False) Then
						Try
							If Not HTSQL.ContainsKey(LCase(strTblName)) Then
								' The name is lowercased to match GetData2's lowercased lookups.
								' Example: "<Query|Orders>SELECT *\r\nFROM T</Query>" is stored
								' under "orders" as "SELECT * FROM T".
								HTSQL.Add(LCase(strTblName), Trim(Replace(strChunk2, vbCrLf, " ")))
							Else
								' A duplicate name keeps the earlier SQL; the later one is only
								' logged.
								ModuleLog("ParseDataSets - Skipped as already in collection! " & strTblName & ":" & vbCrLf & strChunk2, SeverityLvl.ErrorNotify, False, False)
							End If
						Catch ex As Exception

						End Try
					End If

					' Passing the previous result continues the search after the last query
					' instead of finding it again.
					intRet = ExtractChunkVar(strChunk, "<Query|", ">", "</Query>", strTopPart2, strTblName, strChunk2, strBottomPart2, intRet)
				End While
			End If
		End While

		' The returned text no longer contains any Init block.
		ParseDataSets = Text
	End Function

	''' <summary>
	''' Recursive: each repeater row body is parsed by a nested call, so inner repeaters and tags
	''' see the outer row's current position.
	''' </summary>
	Private Function ParseTextMain(ByVal Text As String) As String
		Dim strTopPartR As String = Nothing
		Dim strBottomPartR As String = Nothing
		Dim intRep1 As Integer
		Dim intRep2 As Integer
		Dim strReps As String = Nothing
		Dim sChunk As String = Nothing
		Dim sRepCtlName As String = Nothing

		' Syntax <!--<Repeater|{{name}}>-->body<!--</Repeater>-->; the name lands in sRepCtlName
		' and the body in sChunk.
		intRep1 = ExtractChunkVar(Text, "<!--<Repeater|{{", "}}>-->", "<!--</Repeater>-->", strTopPartR, sRepCtlName, sChunk, strBottomPartR, -1)
		If bDebugLog Then DBugLog("ParseTextMain (recursive for repeaters):" & vbCrLf & Text & vbCrLf & vbCrLf & vbCrLf, SeverityLvl.DebugInfo, True)
		While intRep1 > 0
			' The query is run again on every repeater occurrence. This also runs it when no tag
			' has loaded the table yet.
			QueryDB(sRepCtlName)
			intRep2 = RowCount(sRepCtlName)

			strReps = ""
			' With zero rows, or a failed query that left the table out of HTData, the whole block
			' is dropped.
			If intRep2 > 0 Then
				For I As Integer = 0 To intRep2 - 1
					' Before each row, cached data is dropped for every query whose SQL references
					' this repeater's columns, so that query runs again with the new row's values.
					' Example: a query "lines" whose SQL contains {{orders.id|sql|num}} is
					' refetched for every orders row.
					For Each hde As DictionaryEntry In HTSQL
						If InStr(hde.Value, "{{" & sRepCtlName & ".", CompareMethod.Text) > 0 Then
							If HTData.ContainsKey(hde.Key) Then
								HTData.Remove(hde.Key)
							End If
							If HTDataCurRow.ContainsKey(hde.Key) Then
								HTDataCurRow.Remove(hde.Key)
							End If
						End If
					Next
					' The row is set before the body is parsed, so {{name.column}} tags in the
					' body read row I.
					SetCurRow(sRepCtlName, I)
					strReps &= ParseTextMain(sChunk)
				Next
				' Row outputs are joined in row order and replace the whole repeater block.
				Text = strTopPartR & strReps & strBottomPartR
			Else
				Text = strTopPartR & strBottomPartR
			End If
			intRep1 = ExtractChunkVar(Text, "<!--<Repeater|{{", "}}>-->", "<!--</Repeater>-->", strTopPartR, sRepCtlName, sChunk, strBottomPartR, intRep1)
		End While

		' Visibility blocks are resolved before data tags, so their condition tags are still
		' intact when they are evaluated.
		ParseTextMain = ParseDataTags(ParseVisibilityTags(Text), True)
	End Function

	''' <summary>
	''' Replaces every {{...}} with GetData2's result. QueryDB passes False so values inserted into
	''' SQL are not HTML-encoded or padded.
	''' </summary>
	Private Function ParseDataTags(ByVal Text As String, Optional ByVal PostProcessing As Boolean = True) As String
		Dim intRet As Integer
		Dim t1 As String = Nothing
		Dim t2 As String = Nothing
		Dim sDetail As String = Nothing

		intRet = ExtractChunk(Text, "{{", "}}", t1, sDetail, t2, -1)
		While intRet > 0
			Dim TagResult As String = GetData2(sDetail, 0, PostProcessing)
			Text = t1 & TagResult & t2
			' Passing intRet resumes the search from the previous match position in the rebuilt
			' text.
			intRet = ExtractChunk(Text, "{{", "}}", t1, sDetail, t2, intRet)
		End While

		ParseDataTags = Text
	End Function

	''' <summary>
	''' Handles five block kinds in a fixed order, each as
	''' &lt;!--&lt;Kind|{{expr}}&gt;--&gt;body&lt;!--&lt;/Kind&gt;--&gt;, keeping the body or
	''' removing the whole block.
	''' </summary>
	Private Function ParseVisibilityTags(ByVal Text As String) As String
		Dim intRet As Integer
		Dim t1 As String = Nothing
		Dim t2 As String = Nothing
		Dim sDetail As String = Nothing
		Dim sVisVarExpr As String = Nothing

		' Visible keeps the body when the expression yields a non-empty string. GetData2 is called
		' without post-processing, so blank padding cannot make an empty value count as present.
		intRet = ExtractChunkVar(Text, "<!--<Visible|{{", "}}>-->", "<!--</Visible>-->", t1, sVisVarExpr, sDetail, t2)
		While intRet > 0
			If Len(NZStr(GetData2(sVisVarExpr), "")) > 0 Then
				If bDebugLog Then DBugLog("ParseVisibilityTags VisExpr:" & sVisVarExpr & " (Visible,Show,Data:" & NZStr(GetData2(sVisVarExpr), "") & ")", SeverityLvl.DebugInfo, True)
				' After keeping a body the search restarts from the beginning, so blocks nested in
				' the kept body are found; after a removal it resumes from intRet.
				Text = t1 & sDetail & t2
				intRet = ExtractChunkVar(Text, "<!--<Visible|{{", "}}>-->", "<!--</Visible>-->", t1, sVisVarExpr, sDetail, t2)
			Else
				If bDebugLog Then DBugLog("ParseVisibilityTags VisExpr:" & sVisVarExpr & " (Visible,Data:" & NZStr(GetData2(sVisVarExpr), "") & ")", SeverityLvl.DebugInfo, True)
				Text = t1 & t2
				intRet = ExtractChunkVar(Text, "<!--<Visible|{{", "}}>-->", "<!--</Visible>-->", t1, sVisVarExpr, sDetail, t2, intRet)
			End If
		End While

		' !Visible is the inverse: the body is kept only when the expression yields an empty
		' string.
		intRet = ExtractChunkVar(Text, "<!--<!Visible|{{", "}}>-->", "<!--</!Visible>-->", t1, sVisVarExpr, sDetail, t2)
		While intRet > 0
			If Len(NZStr(GetData2(sVisVarExpr), "")) = 0 Then
				If bDebugLog Then DBugLog("ParseVisibilityTags VisExpr:" & sVisVarExpr & " (!Visible,Show,Data:" & NZStr(GetData2(sVisVarExpr), "") & ")", SeverityLvl.DebugInfo, True)
				Text = t1 & sDetail & t2
				intRet = ExtractChunkVar(Text, "<!--<!Visible|{{", "}}>-->", "<!--</!Visible>-->", t1, sVisVarExpr, sDetail, t2)
			Else
				If bDebugLog Then DBugLog("ParseVisibilityTags VisExpr:" & sVisVarExpr & " (!Visible,Remove,Data:" & NZStr(GetData2(sVisVarExpr), "") & ")", SeverityLvl.DebugInfo, True)
				Text = t1 & t2
				intRet = ExtractChunkVar(Text, "<!--<!Visible|{{", "}}>-->", "<!--</!Visible>-->", t1, sVisVarExpr, sDetail, t2, intRet)
			End If
		End While

		' VisibleNZ keeps the body when the value is numerically non-zero. Example: "0", "" or
		' non-numeric text hides it, and "2.5" shows it.
		intRet = ExtractChunkVar(Text, "<!--<VisibleNZ|{{", "}}>-->", "<!--</VisibleNZ>-->", t1, sVisVarExpr, sDetail, t2)
		While intRet > 0
			If NZDbl(GetData2(sVisVarExpr), 0) <> 0 Then
				If bDebugLog Then DBugLog("ParseVisibilityTags VisExpr:" & sVisVarExpr & " (VisibleNZ,Show,Data:" & NZDbl(GetData2(sVisVarExpr), 0) & ")", SeverityLvl.DebugInfo, True)
				Text = t1 & sDetail & t2
				intRet = ExtractChunkVar(Text, "<!--<VisibleNZ|{{", "}}>-->", "<!--</VisibleNZ>-->", t1, sVisVarExpr, sDetail, t2)
			Else
				If bDebugLog Then DBugLog("ParseVisibilityTags VisExpr:" & sVisVarExpr & " (VisibleNZ,Remove,Data:" & NZDbl(GetData2(sVisVarExpr), 0) & ")", SeverityLvl.DebugInfo, True)
				Text = t1 & t2
				intRet = ExtractChunkVar(Text, "<!--<VisibleNZ|{{", "}}>-->", "<!--</VisibleNZ>-->", t1, sVisVarExpr, sDetail, t2, intRet)
			End If
		End While

		' VisibleZ keeps the body when the value is zero, empty or non-numeric.
		intRet = ExtractChunkVar(Text, "<!--<VisibleZ|{{", "}}>-->", "<!--</VisibleZ>-->", t1, sVisVarExpr, sDetail, t2)
		While intRet > 0
			If NZDbl(GetData2(sVisVarExpr), 0) = 0 Then
				If bDebugLog Then DBugLog("ParseVisibilityTags VisExpr:" & sVisVarExpr & " (VisibleZ,Show,Data:" & NZDbl(GetData2(sVisVarExpr), 0) & ")", SeverityLvl.DebugInfo, True)
				Text = t1 & sDetail & t2
				intRet = ExtractChunkVar(Text, "<!--<VisibleZ|{{", "}}>-->", "<!--</VisibleZ>-->", t1, sVisVarExpr, sDetail, t2)
			Else
				If bDebugLog Then DBugLog("ParseVisibilityTags VisExpr:" & sVisVarExpr & " (VisibleZ,Remove,Data:" & NZDbl(GetData2(sVisVarExpr), 0) & ")", SeverityLvl.DebugInfo, True)
				Text = t1 & t2
				intRet = ExtractChunkVar(Text, "<!--<VisibleZ|{{", "}}>-->", "<!--</VisibleZ>-->", t1, sVisVarExpr, sDetail, t2, intRet)
			End If
		End While

		' VisiblePR keeps the body only when the value differs from the previous row's value, e.g.
		' a group header. On row 0 the previous row offset is negative, so GetData2 yields "" or
		' the tag default for the comparison.
		intRet = ExtractChunkVar(Text, "<!--<VisiblePR|{{", "}}>-->", "<!--</VisiblePR>-->", t1, sVisVarExpr, sDetail, t2)
		While intRet > 0
			If Not PrevRowSame(sVisVarExpr) Then
				If bDebugLog Then DBugLog("ParseVisibilityTags VisExpr:" & sVisVarExpr & " (VisiblePR,Show)", SeverityLvl.DebugInfo, True)
				Text = t1 & sDetail & t2
				intRet = ExtractChunkVar(Text, "<!--<VisiblePR|{{", "}}>-->", "<!--</VisiblePR>-->", t1, sVisVarExpr, sDetail, t2)
			Else
				If bDebugLog Then DBugLog("ParseVisibilityTags VisExpr:" & sVisVarExpr & " (VisiblePR,Remove)", SeverityLvl.DebugInfo, True)
				Text = t1 & t2
				intRet = ExtractChunkVar(Text, "<!--<VisiblePR|{{", "}}>-->", "<!--</VisiblePR>-->", t1, sVisVarExpr, sDetail, t2, intRet)
			End If
		End While

		ParseVisibilityTags = Text
	End Function

	''' <summary>
	''' Finds MatchFront...MatchBack with ExtractChunk, then splits the chunk at the first
	''' MatchBackVar. Example:
	''' "&lt;!--&lt;Visible|{{x.y}}&gt;--&gt;body&lt;!--&lt;/Visible&gt;--&gt;" gives VarName "x.y"
	''' and Chunk "body". Returns 0 when the separator is missing, which ends the callers' loops.
	''' </summary>
	Private Function ExtractChunkVar(ByRef Text As String, ByVal MatchFront As String, ByVal MatchBackVar As String, ByVal MatchBack As String, ByRef Top As String, ByRef VarName As String, ByRef Chunk As String, ByRef Bottom As String, Optional ByVal StartPosBack As Integer = -1) As Integer
		Dim intRet As Integer
		Dim iPosVar As Integer

		intRet = modMain.ExtractChunk(Text, MatchFront, MatchBack, Top, Chunk, Bottom, StartPosBack)

		iPosVar = InStr(Chunk, MatchBackVar)
		If iPosVar > 0 Then
			VarName = Left(Chunk, iPosVar - 1)
			Chunk = Mid(Chunk, iPosVar + Len(MatchBackVar))
		Else
			intRet = 0
		End If

		ExtractChunkVar = intRet
	End Function

	''' <summary>
	''' Tag grammar is table.column|format|formatArg|default|func|funcArg1|funcArg2|flags. It
	''' returns "" for a malformed tag, an unknown table, a table with no rows, or any error.
	''' </summary>
	Private Function GetData2(ByVal VarName As String, Optional ByVal RowOffset As Integer = 0, Optional ByVal PostProcessing As Boolean = False) As String
		Dim tblData As DataTable = Nothing
		Dim sData As Object = Nothing

		'In<!--<Init>, column has how to deref variable, including table name
		'{{TBLNAME.COLUMNNAME}} for a simple variable from the select
		Dim lPos As Integer
		Dim TblName, ColName, Formatting, DefVal As String
		Dim ModFuncName, ModFuncParam1, ModFuncParam2 As String
		Dim DataFlag As Integer
		Dim strFullData As String = String.Empty

		GetData2 = ""
		On Error GoTo ErrHandler
		lPos = InStr(VarName, ".")
		' At least one character must precede the dot; a tag without a table part yields "".
		If lPos > 1 Then
			TblName = LCase(Mid(VarName, 1, lPos - 1))
			Dim Arr1() As String = Split(Mid(VarName, lPos + 1), "|")
			If Arr1.Length > 0 Then ColName = LCase(Arr1(0)) Else ColName = ""
			If Arr1.Length > 1 Then Formatting = LCase(Arr1(1)) Else Formatting = ""
			If Arr1.Length > 2 Then strFullData = Arr1(2) Else strFullData = ""
			If Arr1.Length > 3 Then DefVal = Arr1(3) Else DefVal = ""
			If Arr1.Length > 4 Then ModFuncName = Arr1(4) Else ModFuncName = ""
			If Arr1.Length > 5 Then ModFuncParam1 = Arr1(5) Else ModFuncParam1 = ""
			If Arr1.Length > 6 Then ModFuncParam2 = Arr1(6) Else ModFuncParam2 = ""
			' -1 means "use the instance defaults"; a non-numeric flags field gives 0, which
			' disables all post-processing.
			If Arr1.Length > 7 Then DataFlag = NZInt(Arr1(7), 0) Else DataFlag = -1

			If Not (Len(TblName) = 0 Or Len(ColName) = 0) Then
				' The pseudo-table "global" exposes the parameters and current user details; an
				' unknown column leaves sData as Nothing, so the default applies.
				If StrComp(TblName, "global", CompareMethod.Binary) = 0 Then
					Select Case ColName
						Case "p1"
							sData = P1
						Case "p2"
							sData = P2
						Case "p3"
							sData = P3
						Case "p4"
							sData = P4
						Case "p5"
							sData = P5
						Case "p6"
							sData = P6
						Case "p7"
							sData = P7
						Case "p8"
							sData = P8
						Case "p9"
							sData = P9
						Case "loginid"
							sData = IGWebAppSecure.Main.GetCurrentLoginID()
						Case "dispname"
							sData = IGWebAppSecure.Main.GetCurrentDispName()
						Case "username"
							sData = IGWebAppSecure.Main.GetCurrentUserName()
						Case Else
					End Select
				Else
					' Tables are queried lazily, the first time one of their tags is resolved.
					If HTSQL.ContainsKey(TblName) Then
						If Not HTData.ContainsKey(TblName) Then
							QueryDB(TblName)
						End If

						If HTData.ContainsKey(TblName) Then
							tblData = HTData.Item(TblName)
							Select Case ColName
								' rowindex is 1-based and clamped to at least 1. Example: current
								' row 2 with RowOffset -1 gives 2.
								Case "rowindex"
									sData = CInt(HTDataCurRow.Item(TblName) + 1 + RowOffset)
									If sData < 1 Then sData = 1
								Case "rowcount"
									sData = RowCount(TblName)
								Case Else
									' The offset is relative to the current row; a negative result
									' yields an empty value, which PrevRowSame relies on for the
									' first row.
									RowOffset += HTDataCurRow.Item(TblName)
									If RowOffset < 0 Then
										sData = ""
									Else
										sData = tblData.Rows(RowOffset).Item(ColName)
									End If
							End Select
						Else
							GoTo ExitPoint
						End If
					Else
						GoTo ExitPoint
					End If
				End If

				' An empty value, including an unresolved global column, takes the tag's default.
				If Len(sData) = 0 Then sData = DefVal

				' Comparison functions yield 1 or 0 from (value + funcArg2) against funcArg1, for
				' use with VisibleNZ and VisibleZ. Example: {{orders.rowindex||||mod|2}} gives 1
				' on rows 1 and 3 and 0 on row 2. mod forces a divisor of at least 1.
				If Len(ModFuncName) > 0 Then
					Select Case LCase(ModFuncName)
						Case "mod"
							Dim Modulo As Integer
							Modulo = NZInt(ModFuncParam1, 1)
							If Modulo <= 0 Then Modulo = 1
							sData = IIf((NZInt(sData, 0) + NZInt(ModFuncParam2, 0)) Mod Modulo > 0, 1, 0)
						Case "eq"
							sData = IIf((NZInt(sData, 0) + NZInt(ModFuncParam2, 0)) = NZInt(ModFuncParam1, 1), 1, 0)
						Case "gt"
							sData = IIf((NZInt(sData, 0) + NZInt(ModFuncParam2, 0)) > NZInt(ModFuncParam1, 1), 1, 0)
						Case "lt"
							sData = IIf((NZInt(sData, 0) + NZInt(ModFuncParam2, 0)) < NZInt(ModFuncParam1, 1), 1, 0)
						Case "gteq"
							sData = IIf((NZInt(sData, 0) + NZInt(ModFuncParam2, 0)) >= NZInt(ModFuncParam1, 1), 1, 0)
						Case "lteq"
							sData = IIf((NZInt(sData, 0) + NZInt(ModFuncParam2, 0)) <= NZInt(ModFuncParam1, 1), 1, 0)
						Case "neq"
							sData = IIf((NZInt(sData, 0) + NZInt(ModFuncParam2, 0)) <> NZInt(ModFuncParam1, 1), 1, 0)
						Case "enc_an"
							sData = AlphaNumEncrypt(sData, ModFuncParam1, ModFuncParam2)
						Case Else
					End Select
				End If

				If (Len(Formatting) > 0) And (Len(sData) > 0) Then
					Select Case Formatting
						Case "dec", "decimal", "cur", "currency", "money"
							' The formatArg "Num2Text" spells the number out instead of applying a
							' format pattern.
							If StrComp(strFullData, "Num2Text", CompareMethod.Text) = 0 Then
								sData = NumberToText(CDec(sData))
							Else
								sData = Format(CDec(sData), strFullData)
							End If
						Case "int", "integer"
							If StrComp(strFullData, "Num2Text", CompareMethod.Text) = 0 Then
								sData = NumberToText(CInt(sData))
							Else
								sData = Format(CInt(sData), strFullData)
							End If
						Case "sng", "single"
							If StrComp(strFullData, "Num2Text", CompareMethod.Text) = 0 Then
								sData = NumberToText(CDec(sData))
							Else
								sData = Format(CSng(sData), strFullData)
							End If
						Case "dbl", "double"
							If StrComp(strFullData, "Num2Text", CompareMethod.Text) = 0 Then
								sData = NumberToText(CDec(sData))
							Else
								sData = Format(CDbl(sData), strFullData)
							End If
						Case "dte", "date"
							sData = Format(CDate(sData), strFullData)
						Case "sumtag"
							' Keeps the text before the first "|" and drops one leading "^".
							' Example: "^12|x" becomes "12".
							lPos = InStr(sData, "|")
							If lPos > 0 Then
								sData = Left(sData, lPos - 1)
								If InStr(sData, "^") = 1 Then sData = Mid(sData, 2)
							End If
						Case "sql"
							'Having the "Format" of a data value as sql makes it sql safe
							If (StrComp(strFullData, "str", CompareMethod.Text) = 0) Then
								sData = SQLQuotes(sData, modData.DBType.DBString)
							ElseIf (StrComp(strFullData, "date", CompareMethod.Text) = 0) Then
								sData = SQLQuotes(sData, modData.DBType.DBDate)
							ElseIf (StrComp(strFullData, "datetime", CompareMethod.Text) = 0) Then
								sData = SQLQuotes(sData, modData.DBType.DBDateTime)
							ElseIf (StrComp(strFullData, "shortdatetime", CompareMethod.Text) = 0) Then
								sData = SQLQuotes(sData, modData.DBType.DBShortDateTime)
							ElseIf (StrComp(strFullData, "num", CompareMethod.Text) = 0) Then
								sData = SQLQuotes(sData, modData.DBType.DBNumeric)
							Else
								sData = SQLQuotes(sData, modData.DBType.DBStringN)
							End If
						Case "csv"
							'DC - 17894 - Need to regex data in parsing data tag
							If (InStr(sData, vbCrLf) > 0 Or InStr(sData, ",") > 0 Or InStr(sData, Chr(34)) > 0) Then
								sData = Chr(34) & Replace(sData, Chr(34), Chr(34) & Chr(34)) & Chr(34)
							Else
								sData = NZStr(sData, "")
							End If
						Case "csv2"
							'Always escapes output, for when already reg exed
							sData = Chr(34) & Replace(sData, Chr(34), Chr(34) & Chr(34)) & Chr(34)
						Case Else
							sData = Format(sData, strFullData)
					End Select
				Else
					' Without formatting, three characters are replaced by HTML entity forms.
					sData = NZStr(Replace(Replace(Replace(sData, Chr(169), "&copy;"), Chr(174), "&reg;"), Chr(153), "&#153;"), "")
				End If
				If PostProcessing Then
					' A tag without a flags field combines the three instance defaults into one
					' value.
					If DataFlag < 0 Then
						DataFlag = 0
						If bBlankAddSpc Then DataFlag = DataFlag Or clsReportParser.DataFlag.BlankAddSpc
						If bHtmlEncode Then DataFlag = DataFlag Or clsReportParser.DataFlag.HtmlEncode
						If bReplaceCRLF Then DataFlag = DataFlag Or clsReportParser.DataFlag.ReplaceCRLF
					End If
					' An empty value becomes "&nbsp;" when encoding HTML, or a plain space
					' otherwise, so table cells are not left empty.
					If Len(sData) = 0 Then
						If (DataFlag And clsReportParser.DataFlag.BlankAddSpc) = clsReportParser.DataFlag.BlankAddSpc Then
							If (DataFlag And clsReportParser.DataFlag.HtmlEncode) = clsReportParser.DataFlag.HtmlEncode Then
								sData = "&nbsp;"
							Else
								sData = " "
							End If
						End If
					Else
						' HTML encoding runs before the line break replacement, so the inserted
						' <br> tags are not escaped.
						If (DataFlag And clsReportParser.DataFlag.HtmlEncode) = clsReportParser.DataFlag.HtmlEncode Then
							sData = System.Web.HttpContext.Current.Server.HtmlEncode(sData)
						End If
						' CRLF is replaced first so that one line break becomes one <br>, not two.
						If (DataFlag And clsReportParser.DataFlag.ReplaceCRLF) = clsReportParser.DataFlag.ReplaceCRLF Then
							sData = Replace(Replace(Replace(sData, vbCrLf, "<br>"), vbCr, "<br>"), vbLf, "<br>")
						End If
					End If
				End If

				GetData2 = sData

			End If
		End If
ExitPoint:
		If tblData IsNot Nothing Then
			tblData = Nothing
		End If
		Exit Function

ErrHandler:
		DBugLog("GetData2 Err " & CStr(Err.Number) & " " & Err.Description, SeverityLvl.ErrorNotify, True)
		GoTo ExitPoint
	End Function

	''' <summary>
	''' Case-insensitive comparison of the current row's value with the previous row's value, both
	''' without post-processing.
	''' </summary>
	Private Function PrevRowSame(ByVal VarName As String) As Boolean
		PrevRowSame = (StrComp(GetData2(VarName, 0), GetData2(VarName, -1), CompareMethod.Text) = 0)
	End Function

	''' <summary>
	''' Returns 0 for an empty name, an unknown name, or a query that returned no rows, because such
	''' tables are never added to HTData.
	''' </summary>
	Private Function RowCount(ByVal TblName As String) As Integer
		On Error GoTo ErrHandler
		Dim tblData As DataTable
		If Len(TblName) > 0 Then
			TblName = LCase(TblName)
			If HTSQL.ContainsKey(TblName) Then
				If Not HTData.ContainsKey(TblName) Then
					QueryDB(TblName)
				End If
				If HTData.ContainsKey(TblName) Then
					tblData = TryCast(HTData.Item(TblName), DataTable)
					RowCount = tblData.Rows.Count
				Else
					GoTo ErrHandler
				End If
			Else
				GoTo ErrHandler
			End If
		End If
ErrHandler:
		tblData = Nothing
	End Function

	''' <summary>
	''' Runs a named query and caches it only when it returns rows. Tags inside the SQL are expanded
	''' without post-processing, so a {{t.c|sql|num}} tag inserts a quoted value taken from the
	''' current row of another table.
	''' </summary>
	Private Sub QueryDB(ByVal TblName As String)
		On Error GoTo ErrHandler
		Dim tblData As DataTable
		If Len(TblName) > 0 Then
			TblName = LCase(TblName)
			If HTSQL.ContainsKey(TblName) Then
				If HTData.ContainsKey(TblName) Then
					HTData.Remove(TblName)
				End If

				tblData = New DataTable(TblName)

				' Data tags in the SQL may trigger QueryDB for other tables, so one query can
				' depend on another's current row.
				Dim strQueryText As String = ParseDataTags(HTSQL.Item(TblName), False)

				ExecSQLDRCustom(strQueryText, tblData, MyConnStr, 240, False, "")

				QueriesRun &= IIf(Len(QueriesRun) > 0, vbCrLf & vbCrLf, "") & strQueryText & vbCrLf & tblData.Rows.Count & " row(s) returned"

				' With no rows the table stays out of HTData, so its tags yield "" and repeaters
				' over it drop their block.
				If tblData.Rows.Count > 0 Then
					HTData.Add(TblName, tblData)
					HTDataCurRow.Add(TblName, 0)
				Else
					ModuleLog("QueryDB Error - No Results for Query - TblName: " & TblName & ", SQL: " & strQueryText, SeverityLvl.ErrorNotify, False, False)
				End If
			End If
		End If
ErrHandler:
		tblData = Nothing
	End Sub

	''' <summary>
	''' A negative row or an empty name resets the row to 0; names that were never loaded are
	''' ignored.
	''' </summary>
	Private Sub SetCurRow(ByVal TblName As String, ByVal RowNo As Integer)

		On Error GoTo ErrHandler
		If (Len(TblName) > 0 And RowNo >= 0) Then
			TblName = LCase(TblName)
			If HTDataCurRow.ContainsKey(TblName) Then
				HTDataCurRow.Item(TblName) = RowNo
			End If
		Else
			If HTDataCurRow.ContainsKey(TblName) Then
				HTDataCurRow.Item(TblName) = 0
			End If
		End If

ErrHandler:
	End Sub

End Class
