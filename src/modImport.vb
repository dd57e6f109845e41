Imports IGWebAppSecure.Main

Module modImport

	'set an import to pending, once uploaded by the user. Worker threads pick it up and change it to processing.
	'Then, when done, the import is marked as Done or Error.

	Friend Enum SheetNameMatch
		Start
		[End]
	End Enum

	''' <summary>
	''' ImptMods is a pipe-separated module list. Blank entries are ignored, and a "%" entry
	''' anywhere selects every module and drops the entries read before it. Returns True only when
	''' at least one sheet or file was imported.
	''' </summary>
	Friend Function DoImport(ByVal UploadedFilePath As String, ByVal ImptMods As String, Optional ByRef strError As String = "", Optional ByRef SheetMatchCnt As Integer = 0, Optional ByRef SheetMatchDetails As String = "", Optional ByVal WakeImportSvc As Boolean = True, Optional ByVal ImportParam1 As String = "", Optional ByVal ImportParam2 As String = "", Optional ByVal ImportParam3 As String = "") As Boolean
		'1. will loop all the import formats available (for the module to import)
		'2. approximately match each sheet of the excel sheet to the import format (based on sheet name and field name(s)/count).
		'		Upon matching, the Import format is sent against the data table (sheet) to do the actual importing.

		'Notes:
		' Handling file types - note we have not tested AccessDB files - development permitting in the future.
		'		Different drivers are used for xls (jet) vs xlsx (ACE), followed by different connection strings.
		'		.txt is a lot simpler - because it's all done thru the GenericParser, all we really need to handle is the filename vs table name.
		'		For .txt, the table name is based on the filename (upload file name) vs. the sheet match expression.

		Dim ImportOK As Boolean
		Dim strSQL As String = String.Empty
		Dim MainImpDT As DataTable = Nothing
		Dim ImportExt As String = LCase(IO.Path.GetExtension(UploadedFilePath))
		strError = ""
		ImportLog("DoImport v3 - started", 2)
		Dim ImptModsListQuery() As String = Split(ImptMods, "|")
		Dim ImptModsQuery As String = ""
		For xx = LBound(ImptModsListQuery) To UBound(ImptModsListQuery)
			If Len(Trim(ImptModsListQuery(xx))) > 0 Then
				If Trim(ImptModsListQuery(xx)) = "%" Then
					'select all
					ImptModsQuery = ""
					Exit For
				End If
				ImptModsQuery &= IIf(Len(ImptModsQuery) > 0, ",", "") & SQLQuotes(Trim(ImptModsListQuery(xx)), DBType.DBStringN)
			End If
		Next
		' Both queries keep only setup rows that have a temp table name, so rows without one are
		' never candidates.
		If Len(ImptModsQuery) > 0 Then
			strSQL = "SELECT ImportID, Module, ImportDescription, TableColDescription, ImportToTmpTable, SheetIdentifier, PostImportEXEC_SP, ImportStatus, StartTime, EndTime, ResultMsg, ImportFileName, TmpTblImportID FROM tblMainImportSetup WHERE Module IN (" & ImptModsQuery & ") AND LEN(ImportToTmpTable)>0"
		Else
			strSQL = "SELECT ImportID, Module, ImportDescription, TableColDescription, ImportToTmpTable, SheetIdentifier, PostImportEXEC_SP, ImportStatus, StartTime, EndTime, ResultMsg, ImportFileName, TmpTblImportID FROM tblMainImportSetup WHERE LEN(ImportToTmpTable)>0"
		End If
		' Setup is loaded before the file is looked at, and a result of zero or less stops here
		' with the support message.
		If ExecSQLDR(strSQL, MainImpDT, 240, False, "") <= 0 Then
			strError &= "<li>Error loading import setup data, please contact support</li>"
			Return False
		End If

		'do the import
		If Not IO.File.Exists(UploadedFilePath) Then
			strError &= "<li>File does not exist (" & System.Web.HttpUtility.HtmlEncode(UploadedFilePath) & ")</li>"
			Return False
		End If

		' The extension is compared in lower case, so ".XLSX" is read as ".xlsx".
		If ImportExt = ".xls" Or ImportExt = ".xlsx" Or ImportExt = ".xlsm" Then
			'using jet(xls) or ACE. (xlsx,xlsm)
			ImportOK = _DoImportExcel(MainImpDT, UploadedFilePath, ImportExt, ImptMods, True, strError, SheetMatchCnt, SheetMatchDetails, ImportParam1, ImportParam2, ImportParam3)

		ElseIf ImportExt = ".txt" Then
			' Excel sheets carry header names (HDR=Yes), so names are compared there. Text files
			' are read without a header row, so only their column count is checked.
			ImportOK = _DoImportTxtTab(MainImpDT, UploadedFilePath, ImportExt, ImptMods, False, strError, SheetMatchCnt, SheetMatchDetails, ImportParam1, ImportParam2, ImportParam3)
		Else
			strError &= "<li>Unsupported import file format, please select an excel file (.xls, .xlsx, .xlsm) or tab-delimited text file (.txt) to upload.</li>"
			Return False
		End If

		'wake service to process stuff, if we managed to import stuff.
		If ImportOK Then
			If modLogging._DebugLvl >= 2 Then ImportLog(SheetMatchDetails, 0)
			' This moves every setup row in PENDING, not only the rows touched by this upload. The
			' service is woken only when at least one row moved.
			If ExecSQLNonQuery("UPDATE tblMainImportSetup SET ImportStatus='PENDING SVC',StartTime=GETDATE(),EndTime=NULL,ResultMsg='' WHERE ImportStatus='PENDING';", 240, False, "") > 0 Then

				'wake up service.
				If WakeImportSvc Then
					If Not WakeImportService() Then strError &= "<li>Could not locate service settings to wake service.<br /></li>" 'error on wake!
				End If
			Else
				strError &= "<li>Could not update import status to continue - please check with support.<br /></li>"
			End If
		Else
			' The match details contain sheet and column names from the uploaded file, so they are
			' HTML-encoded before going into the error list.
			If SheetMatchCnt <= 0 Then strError &= "<li>No matching sheets to import-details:<br />" & Replace(System.Web.HttpUtility.HtmlEncode(SheetMatchDetails), vbCrLf, "<br />" & vbCrLf) & "</li>"
			ImportLog(SheetMatchDetails, 0)
		End If
		Return ImportOK
	End Function

	''' <summary>
	''' Looks the service up by executable name, trying EventService.exe first, and wakes it on the
	''' local machine. False means neither name was found; the result of WakeService itself is not
	''' checked.
	''' </summary>
	Friend Function WakeImportService() As Boolean
		Dim svcnm As String = clsGenericBizSenseSvc.GetServiceName("EventService.exe")
		If Len(svcnm) <= 0 Then
			svcnm = clsGenericBizSenseSvc.GetServiceName("EventModule.exe")
		End If
		If Len(svcnm) > 0 Then
			Dim objService As New clsGenericBizSenseSvc(svcnm, "127.0.0.1")
			objService.WakeService()
			objService = Nothing
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' All tests ignore case. An empty expression or a lone "%" matches anything, "%abc%" matches names
	''' containing abc, and "abc" must equal the whole name. For example "Sales%" matches "SalesQ1$"
	''' but "%Sales" does not.
	''' </summary>
	Friend Function _CheckMatchingName(ByVal DataToMatch As String, ByVal MatchExpression As String, Optional ByVal CheckAlternate As Boolean = False) As Boolean
		Dim bMatched As Boolean = False
		Dim MatchExpressionAsGiven As String = MatchExpression
		If Len(MatchExpression) = 0 Or MatchExpression = "%" Then
			bMatched = True
		ElseIf Left(MatchExpression, 1) = "%" And Right(MatchExpression, 1) = "%" Then
			'do a smart search
			MatchExpression = Mid(MatchExpression, 2, Len(MatchExpression) - 2)
			bMatched = InStr(DataToMatch, MatchExpression, CompareMethod.Text) > 0
		ElseIf Left(MatchExpression, 1) <> "%" And Right(MatchExpression, 1) <> "%" Then
			'match the whole word only
			bMatched = StrComp(DataToMatch, MatchExpression, CompareMethod.Text) = 0
		ElseIf Left(MatchExpression, 1) = "%" Then
			'starts with
			MatchExpression = Mid(MatchExpression, 2)
			' A leading % alone tests the end of the name, so "%Data$" matches "StockData$".
			bMatched = DataToMatch.EndsWith(MatchExpression, System.StringComparison.InvariantCultureIgnoreCase)
		ElseIf Right(MatchExpression, 1) = "%" Then
			MatchExpression = Mid(MatchExpression, 1, Len(MatchExpression) - 1)
			bMatched = DataToMatch.StartsWith(MatchExpression, System.StringComparison.InvariantCultureIgnoreCase)
		End If
		If Not bMatched Then
			' Only the expression has its dots swapped for #; the name being tested is left as it
			' is. This second pass runs only when the first pass found no match.
			If CheckAlternate Then
				'we allow for dot notation to be replaced by hash (#) to accomodate some excel sheet naming, for e.g. "16.xls" can become "16#xls""
				'note this is only changed for the expression not the datatomatch. We can do the reverse too maybe, but later.
				MatchExpression = Replace(MatchExpressionAsGiven, ".", "#")
				If Len(MatchExpression) = 0 Then
					bMatched = True
				ElseIf Left(MatchExpression, 1) = "%" And Right(MatchExpression, 1) = "%" Then
					'do a smart search
					MatchExpression = Mid(MatchExpression, 2, Len(MatchExpression) - 2)
					bMatched = InStr(DataToMatch, MatchExpression, CompareMethod.Text) > 0
				ElseIf Left(MatchExpression, 1) <> "%" And Right(MatchExpression, 1) <> "%" Then
					'match the whole word only
					bMatched = StrComp(DataToMatch, MatchExpression, CompareMethod.Text) = 0
				ElseIf Left(MatchExpression, 1) = "%" Then
					'starts with
					MatchExpression = Mid(MatchExpression, 2)
					bMatched = DataToMatch.EndsWith(MatchExpression, System.StringComparison.InvariantCultureIgnoreCase)
				ElseIf Right(MatchExpression, 1) = "%" Then
					MatchExpression = Mid(MatchExpression, 1, Len(MatchExpression) - 1)
					bMatched = DataToMatch.StartsWith(MatchExpression, System.StringComparison.InvariantCultureIgnoreCase)
				End If
			End If
		End If
		Return bMatched
	End Function

	''' <summary>
	''' Matching is by position: column i of the table must line up with entry i of the
	''' pipe-separated list, so the list order is also the insert order. ColListFieldBreakdown and
	''' SQLInsertFieldListPart are outputs the caller reuses to build the insert.
	''' </summary>
	Friend Function _CheckMatchingFields(ByRef Tbl As DataTable, ByVal ColListToMatch As String, ByVal CheckColNames As Boolean, ByRef ColListFieldBreakdown() As String,
	 ByRef SQLInsertFieldListPart As String, ByRef MatchDebugInfo As String) As Boolean
		Dim colmatchcnt As Integer = 0
		ColListFieldBreakdown = Split(ColListToMatch, "|")
		SQLInsertFieldListPart = ""
		MatchDebugInfo = ""
		' A count mismatch fails at once, before any name is compared. For "Code|Name|Qty" the
		' table needs exactly 3 columns.
		If Tbl.Columns.Count <> ColListFieldBreakdown.Count Then
			MatchDebugInfo &= "Sheet # of columns do not match (Excel " & CStr(Tbl.Columns.Count) & " cols vs. import definition " & CStr(ColListFieldBreakdown.Count) & " cols)" & vbCrLf
			If CheckColNames Then
				Dim strfromexcel As String = ""
				For i As Integer = 0 To Tbl.Columns.Count - 1
					strfromexcel &= IIf(Len(strfromexcel) > 0, "|", "") & NZStr(Tbl.Columns(i).ColumnName, "")
				Next
				MatchDebugInfo &= "Excel: " & strfromexcel & vbCrLf
			End If
			MatchDebugInfo &= "Defn.: " & ColListToMatch & vbCrLf
			Return False
		End If
		' With CheckColNames off, as on the text path, only the column count decides the match,
		' since generated column names would never equal the definition.
		For i As Integer = LBound(ColListFieldBreakdown) To UBound(ColListFieldBreakdown)
			'check each sub-element.
			If CheckColNames Then
				'compare the field names.
				If UCase(ColListFieldBreakdown(i)) = UCase(Tbl.Columns(i).ColumnName) Then
					colmatchcnt += 1
				Else
					MatchDebugInfo &= "Field# " & CStr(i) & " does not match (Excel [" & Tbl.Columns(i).ColumnName & "] vs. import field definition [" & ColListFieldBreakdown(i) & "])" & vbCrLf
				End If
			Else
				'bypass name checking so just add
				colmatchcnt += 1
			End If
		Next
		' Every position must match. One differing name rejects the whole definition, and the
		' reasons are left in MatchDebugInfo.
		If colmatchcnt = Tbl.Columns.Count Then
			MatchDebugInfo &= "All fields match! IMPORT CANDIDATE" & vbCrLf
			'Build the insert list.
			For i As Integer = LBound(ColListFieldBreakdown) To UBound(ColListFieldBreakdown)
				'check each sub-element.
				SQLInsertFieldListPart &= IIf(Len(SQLInsertFieldListPart) > 0, ",", "") & CheckSanitizeField(ColListFieldBreakdown(i), False)
			Next
			If Len(SQLInsertFieldListPart) > 0 Then
				Return True
			Else
				MatchDebugInfo &= "Invalid or missing field name list!"
				Return False
			End If
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Each qualifying worksheet is tested against every setup row, so one sheet can feed several
	''' temp tables and several sheets can feed one. Any jump to CleanUp leaves the result False,
	''' while rows already inserted for earlier matches remain.
	''' </summary>
	Private Function _DoImportExcel(ByRef dtIS As DataTable, ByVal UploadedFilePath As String, ByVal FileExt As String, ByVal ImptMods As String, Optional ByVal CheckColNames As Boolean = True, Optional ByRef strError As String = "", Optional ByRef SheetMatchCnt As Integer = 0, Optional ByRef SheetMatchDetails As String = "", Optional ByVal ImportParam1 As String = "", Optional ByVal ImportParam2 As String = "", Optional ByVal ImportParam3 As String = "") As Boolean
		On Error GoTo ErrHndl
		_DoImportExcel = False
		SheetMatchCnt = 0
		SheetMatchDetails = ""

		Dim ConnString As String = String.Empty

		Dim dtExcelSheetInfo As DataTable
		Dim da As OleDb.OleDbDataAdapter = Nothing
		Dim cmd As OleDb.OleDbCommand = Nothing
		Dim cn As OleDb.OleDbConnection = Nothing

		ImportLog("_DoImportExcel - started, UploadedFilePath:" & UploadedFilePath & ", FileExt:" & FileExt & ", ImptMods:" & ImptMods & ", CheckColNames:" & CheckColNames, 2)

		'connect to the excel database to retrieve sheet names
		Select Case FileExt
			Case ".xls"
				' HDR=Yes makes the first sheet row the column names that _CheckMatchingFields
				' compares against the definition.
				ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & UploadedFilePath & ";Extended Properties=""Excel 8.0;HDR=Yes;IMEX=2"""

			Case ".xlsx", ".xlsm"
				ConnString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & UploadedFilePath & ";Extended Properties=""Excel 12.0;HDR=Yes;IMEX=2"""
		End Select

		cn = New OleDb.OleDbConnection(ConnString)

		If cn.State = ConnectionState.Closed Then
			cn.Open()
		End If

		dtExcelSheetInfo = cn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, Nothing)

		If dtExcelSheetInfo Is Nothing Or dtExcelSheetInfo.Rows.Count = 0 Then
			ImportLog("No excel sheets found in import file, please double check.", 2)
			strError &= "<li>No excel sheets found in import file, please double check.</li>"
			GoTo CleanUp
		End If


		'if we come here we have the Excel sheet info.
		'UPDATE use of import setup info - which is indeed initialised based
		'on the module access of the user - see Main.aspx.
		Dim tCmdA As String
		Dim tmpImportID As Integer

		SheetMatchDetails = dtIS.Rows.Count & " import format(s) configured (Mods=" & ImptMods & ")" & vbCrLf &
			"-------------------------------------------------------------------" & vbCrLf

		Dim strImportSetupID As String = String.Empty
		Dim tSheetName As String
		Dim j As Integer = 0
		Dim tSheetIdentifier As String = String.Empty
		Dim ColListFieldBreakdown() As String = {}
		Dim tmpSQLInsertFieldListPart As String = ""
		Dim tMatchDebugInfo As String = ""
		Dim drIS As DataRow
		Dim drS As DataRow
		Dim dtSheets As DataSet

		' The tables schema can also list named ranges. Only names ending in $ (or $' when the
		' sheet name is quoted) are read as worksheets.
		For Each drS In dtExcelSheetInfo.Rows
			dtSheets = New DataSet
			'1. take an Excel sheet
			'1a. read in the sheet into a RecordSet object for importing later

			'for this excel file, we now loop thru the import setup to find matching import setups(s) for the current sheet.

			tSheetName = NZStr(drS("TABLE_NAME"), "")

			'2. check the sheet validity
			If tSheetName.EndsWith("$") Or tSheetName.EndsWith("$'") Then
				'potentially a valid sheet....
				cmd = New OleDb.OleDbCommand("SELECT * FROM [" & tSheetName & "]", cn)
				da = New OleDb.OleDbDataAdapter(cmd)
				' j counts only worksheets that passed the name test, giving each a distinct table
				' name.
				j += 1
				da.Fill(dtSheets, "Tbl" & j)

				' Sheets with no data rows are skipped without a line in SheetMatchDetails.
				If dtSheets.Tables("Tbl" & j).Rows.Count > 0 Then
					'at least some data, and hopefully the col names are there... now we need to check the col names against the import entries.
					For Each drIS In dtIS.Rows
						'loop thru the import setup informaiton to match this table.
						strImportSetupID = NZStr(drIS("ImportID"), "")
						' Passing True to _CheckMatchingName allows a second try with dots in the
						' identifier replaced by #.
						tSheetIdentifier = NZStr(drIS("SheetIdentifier"), "")

						'3a. check matching sheet names
						If _CheckMatchingName(tSheetName, NZStr(drIS("SheetIdentifier"), ""), True) Then
							'3b. check matching fields
							If _CheckMatchingFields(dtSheets.Tables("Tbl" & j), NZStr(drIS("TableColDescription"), ""), CheckColNames, ColListFieldBreakdown, tmpSQLInsertFieldListPart, tMatchDebugInfo) Then
								'yeah match!!!
								If InStr(UCase(NZStr(drIS("ImportStatus"), "")), "PENDING", CompareMethod.Text) > 0 OrElse InStr(UCase(NZStr(drIS("ImportStatus"), "")), "PENDING SVC", CompareMethod.Text) > 0 OrElse InStr(UCase(NZStr(drIS("ImportStatus"), "")), "PROCESSING", CompareMethod.Text) > 0 Then
									'busy, don't overwrite!
									SheetMatchDetails &= strImportSetupID & ": CANNOT IMPORT as another import is currently in progress." & vbCrLf
									' A PENDING, PENDING SVC or PROCESSING status stops the whole
									' upload, not just this sheet. dtIS is the snapshot read by
									' DoImport, so a status set to PENDING earlier in this loop
									' does not block a later sheet matching the same setup row.
									strError &= "<li>Data import currently in progress. Please try again later.</li>"
									GoTo CleanUp
								End If


								'determine the next tmp table import id - auto increment from max last run.
								tmpImportID = NZInt(ExecSQLScalar("SELECT MAX(ImportID) FROM " & NZStr(drIS("ImportToTmpTable"), ""), 240, False, ""), 0) + 1
								SheetMatchDetails &= strImportSetupID & ": IMPORT into " & NZStr(drIS("ImportToTmpTable"), "") & " (ImportID=" & CStr(tmpImportID) & ")" & vbCrLf

								'is module set to multi-upload mode?
								If NZInt(ExecSQLScalar("SELECT MultiUpload FROM tblMainImportSetup WHERE ImportID=" & SQLQuotes(strImportSetupID, DBType.DBStringN), 240, False, ""), 0) Then
									'2018-03-30 Expand so that we can determine if the import table as non repl insert column
									'If curruent table contains the ImportRunID column, populate it with the ImportRunID
									Dim strQ As String = "DECLARE @ImportRunID int, @RetMsg nvarchar(max); EXEC [dbo].[spMain_ImportStep01Begin] " & GetCurrentLoginID() & ", " &
										SQLQuotes(strImportSetupID, DBType.DBStringN) & ", " & SQLQuotes(tmpImportID, DBType.DBStringN) & ", " & SQLQuotes(UploadedFilePath, DBType.DBStringN) & ", " &
										SQLQuotes(ImportParam1, DBType.DBStringN) & ", " & SQLQuotes(ImportParam2, DBType.DBStringN) & ", " & SQLQuotes(ImportParam3, DBType.DBStringN) & ", @ImportRunID OUTPUT, @RetMsg OUTPUT; SELECT @ImportRunID;"
									' Any non-zero MultiUpload value selects this path, where
									' status is tracked per run in tblMainImportHistory. The
									' procedure returns the run id through its output parameter; 0
									' or NULL means the run was not logged, and nothing is
									' inserted.
									Dim ImportRunID As Integer = NZInt(ExecSQLScalar(strQ, 240, False, ""), 0)

									If ImportRunID > 0 Then

										'allow to continue to import data into tmp table - this is a little weird but in the interest of time, it's maybe the least disruptive way to handle this.
										SheetMatchCnt += 1
										' The two leading columns take the temp import id and the
										' sheet name, matching the order of the VALUES list built
										' in _DoImportTblRows.
										tmpSQLInsertFieldListPart = "INSERT INTO " & CheckSanitizeField(NZStr(drIS("ImportToTmpTable"), ""), False) & " ([ImportID],[SheetName]," & tmpSQLInsertFieldListPart & ")"

										If Not _DoImportTblRows(dtSheets.Tables("Tbl" & j), ColListFieldBreakdown, tmpImportID, tSheetName, tmpSQLInsertFieldListPart, strError:=strError) Then
											strQ = "UPDATE tblMainImportHistory SET ImportStatus='ERROR',EndTime=GETDATE(),LoginID=" & GetCurrentLoginID() & ",ResultMsg='Error on importing row data (_DoImportExcel)' WHERE ImportRunID=" & ImportRunID
											ExecSQLNonQuery(strQ, 240, False, "")
											GoTo CleanUp
										Else
											' Only a run still in PENDING is moved on; a run the
											' procedure left in another state is not touched.
											strQ = "UPDATE tblMainImportHistory SET ImportStatus='PENDING SVC',StartTime=GETDATE(),EndTime=NULL,ResultMsg='' WHERE ImportStatus='PENDING' AND ImportRunID=" & ImportRunID
											ExecSQLNonQuery(strQ, 240, False, "")

										End If
									Else
										strError &= "<li>Could not insert into tblMainImportHistory.</li>"
										strQ = "UPDATE tblMainImportSetup SET ImportStatus='ERROR',EndTime=GETDATE(),LoginID=" & GetCurrentLoginID() & ",ResultMsg='Error on logging import details and status (_DoImportExcel)' WHERE ImportID=" & SQLQuotes(strImportSetupID, DBType.DBStringN)
										ExecSQLNonQuery(strQ, 240, False, "")
										GoTo CleanUp
									End If
								Else
									'Update the Module import setup to pending (now the tmp table key index is available for sure).
									Dim UpdateOK As Boolean = False
									'2018-06-15 - update the import status to pending with/without additional import parameters if provided.
									'note that 3 import parameters are supported for legacy reasons,
									'and will be replaced in time with another table tblImportParam.
									'importid|ImportParameterTypeID|importparamvalue

									'try the 3-import parameter stuff.
									tCmdA = "UPDATE tblMainImportSetup SET ImportFileName=" & SQLQuotes(UploadedFilePath, DBType.DBStringN) &
										",ImportParam1=" & SQLQuotes(ImportParam1, DBType.DBStringN) & ",ImportParam2=" & SQLQuotes(ImportParam2, DBType.DBStringN) &
										",ImportParam3=" & SQLQuotes(ImportParam3, DBType.DBStringN) &
										",TmpTblImportID=TmpTblImportID+'|'+" & SQLQuotes(tmpImportID, DBType.DBStringN) & ",ImportStatus='PENDING',StartTime=GETDATE(),LoginID=" & GetCurrentLoginID() & ",ResultMsg='' WHERE ImportID=" & SQLQuotes(strImportSetupID, DBType.DBStringN)
									' TmpTblImportID keeps a pipe-separated list of temp ids, so
									' "3|7" becomes "3|7|8" after import 8. The setup row is
									' marked PENDING before its rows are inserted, so a failed
									' insert must set it to ERROR below; otherwise it stays
									' PENDING and the busy check blocks later uploads.
									If ExecSQLNonQuery(tCmdA, 240, False, "") > 0 Then
										UpdateOK = True
									Else
										'if no value is provided, try the cut-down version.
										If Len(ImportParam1) = 0 AndAlso Len(ImportParam2) = 0 AndAlso Len(ImportParam3) = 0 Then
											' This shorter update, without the ImportParam
											' columns, is tried only when no parameters were
											' supplied. With parameters, failure of the full
											' update is final.
											tCmdA = "UPDATE tblMainImportSetup SET ImportFileName=" & SQLQuotes(UploadedFilePath, DBType.DBStringN) &
										",TmpTblImportID=TmpTblImportID+'|'+" & SQLQuotes(tmpImportID, DBType.DBStringN) & ",ImportStatus='PENDING',StartTime=GETDATE(),LoginID=" & GetCurrentLoginID() & ",ResultMsg='' WHERE ImportID=" & SQLQuotes(strImportSetupID, DBType.DBStringN)
											If ExecSQLNonQuery(tCmdA, 240, False, "") > 0 Then
												UpdateOK = True
											End If
										End If
									End If
									If UpdateOK Then
										SheetMatchCnt += 1
										tmpSQLInsertFieldListPart = "INSERT INTO " & CheckSanitizeField(NZStr(drIS("ImportToTmpTable"), ""), False) & " ([ImportID],[SheetName]," & tmpSQLInsertFieldListPart & ")"
										If Not _DoImportTblRows(dtSheets.Tables("Tbl" & j), ColListFieldBreakdown, tmpImportID, tSheetName, tmpSQLInsertFieldListPart, strError:=strError) Then
											tCmdA = "UPDATE tblMainImportSetup SET ImportStatus='ERROR',EndTime=GETDATE(),LoginID=" & GetCurrentLoginID() & ",ResultMsg='Error on importing row data (_DoImportExcel)' WHERE ImportID=" & SQLQuotes(strImportSetupID, DBType.DBStringN)
											ExecSQLNonQuery(tCmdA, 240, False, "")
											GoTo CleanUp
										End If
									Else
										strError &= "<li>Could not update tblMainImportSetup.</li>"
										tCmdA = "UPDATE tblMainImportSetup SET ImportStatus='ERROR',EndTime=GETDATE(),LoginID=" & GetCurrentLoginID() & ",ResultMsg='Error on logging import details and status (_DoImportExcel)' WHERE ImportID=" & SQLQuotes(strImportSetupID, DBType.DBStringN)
										ExecSQLNonQuery(tCmdA, 240, False, "")
										GoTo CleanUp
									End If
								End If
							Else
								SheetMatchDetails &= strImportSetupID & ": No match for sheet fields (Excel " & tSheetName & ") " & vbCrLf & tMatchDebugInfo
							End If

						Else
							SheetMatchDetails &= strImportSetupID & ": No match for sheet name (Excel " & tSheetName & ") vs import definition (" & tSheetIdentifier & ")" & vbCrLf
						End If
					Next drIS
				End If
			End If
		Next drS
		' Reached only after every sheet was processed. Success needs at least one match and no
		' error text, including text added by row-level failures.
		_DoImportExcel = (SheetMatchCnt > 0 And Len(strError) = 0)
CleanUp:
		If cmd IsNot Nothing Then cmd.Dispose()
		cmd = Nothing
		If da IsNot Nothing Then da.Dispose()
		da = Nothing
		If cn IsNot Nothing Then
			cn.Close()
			cn.Dispose()
		End If
		cn = Nothing

		Exit Function
' Errors arrive here through On Error and are appended to strError and logged. Cleanup still runs,
' and the return value stays as it was before the error.
ErrHndl:
		strError &= "<li>Error " & Err.Number & " in _DoImportExcel: " & System.Web.HttpUtility.HtmlEncode(Err.Description) & "</li>"
		ImportLog("modImport->_DoImportExcel:" & vbCrLf & strError, 0)
		ImportLog("modImport->_DoImportExcel SheetMatchDetails:" & vbCrLf & SheetMatchDetails, 0)
		GoTo CleanUp
	End Function

	''' <summary>
	''' The file name without extension takes the place of the sheet name, both for matching and for
	''' the SheetName column. A busy or failed setup row ends the function at once, returning the
	''' value set so far.
	''' </summary>
	Private Function _DoImportTxtTab(ByRef dtIS As DataTable, ByVal UploadedFilePath As String, ByVal FileExt As String, ByVal ImptMods As String, Optional ByVal CheckColNames As Boolean = True, Optional ByRef strError As String = "", Optional ByRef SheetMatchCnt As Integer = 0, Optional ByRef SheetMatchDetails As String = "", Optional ByVal ImportParam1 As String = "", Optional ByVal ImportParam2 As String = "", Optional ByVal ImportParam3 As String = "") As Boolean
		On Error GoTo ErrHndl
		_DoImportTxtTab = False
		SheetMatchCnt = 0
		Dim ImportFileNameOnly As String = IO.Path.GetFileNameWithoutExtension(UploadedFilePath)

		SheetMatchDetails = dtIS.Rows.Count & " import format(s) configured (Mods=" & ImptMods & ")" & vbCrLf &
			"-------------------------------------------------------------------" & vbCrLf

		Dim strImportSetupID As String = String.Empty

		Dim tmpImportID As Integer

		Dim ImportSheetIdentifier As String = String.Empty
		Dim drIS As DataRow
		Dim tDT As DataTable
		Dim gp As GenericParsing.GenericParserAdapter
		Dim ColListFieldBreakdown() As String = {}
		Dim SQLInsertFieldListPart As String = ""
		Dim MatchDebugInfo As String = ""
		'Txt file processing
		gp = New GenericParsing.GenericParserAdapter(UploadedFilePath, System.Text.Encoding.Default)
		'TabSeparatedFormat
		gp.ColumnDelimiter = vbTab.ToCharArray()(0)
		' Bytes are decoded with Encoding.Default, the machine's ANSI code page. With no header
		' row, the first line is imported as data and column names are generated, which is why
		' CheckColNames is False here.
		gp.FirstRowHasHeader = False
		gp.MaxBufferSize = 65535
		' Rows beyond 1,000,000 are not read.
		gp.MaxRows = 1000000
		gp.TextQualifier = """"c

		tDT = gp.GetDataTable
		gp.Dispose()
		Dim tmpImpSetupQ As String
		For Each drIS In dtIS.Rows
			'loop thru the import setup information to match this table.
			strImportSetupID = NZStr(drIS("ImportID"), "")
			ImportSheetIdentifier = NZStr(drIS("SheetIdentifier"), "")

			' There is no # alternate here, since the file name is tested exactly as uploaded.
			If Not _CheckMatchingName(ImportFileNameOnly, NZStr(drIS("SheetIdentifier"), ""), False) Then
				SheetMatchDetails &= strImportSetupID & ": No match for filename (" & ImportFileNameOnly & ") vs import definition (" & ImportSheetIdentifier & ")" & vbCrLf
			Else
				'3b. check matching fields
				If Not _CheckMatchingFields(tDT, NZStr(drIS("TableColDescription"), ""), CheckColNames, ColListFieldBreakdown, SQLInsertFieldListPart, MatchDebugInfo) Then
					SheetMatchDetails &= strImportSetupID & ": No match for fields (" & ImportFileNameOnly & ") " & vbCrLf & MatchDebugInfo
				Else
					If InStr(UCase(NZStr(drIS("ImportStatus"), "")), "PENDING", CompareMethod.Text) > 0 OrElse InStr(UCase(NZStr(drIS("ImportStatus"), "")), "PENDING SVC", CompareMethod.Text) > 0 OrElse InStr(UCase(NZStr(drIS("ImportStatus"), "")), "PROCESSING", CompareMethod.Text) > 0 Then
						'busy, don't overwrite!
						SheetMatchDetails &= strImportSetupID & ": CANNOT IMPORT as another import is currently in progress." & vbCrLf
						ImportLog(SheetMatchDetails, 2)
						strError &= "<li>Data import currently in progress. Please try again later.</li>"
						Exit Function
					End If

					'determine the next tmp table import id - auto increment from max last run.
					tmpImportID = NZInt(ExecSQLScalar("SELECT MAX(ImportID) FROM " & NZStr(drIS("ImportToTmpTable"), ""), 240, False, ""), 0) + 1
					SheetMatchDetails &= strImportSetupID & ": IMPORT into " & NZStr(drIS("ImportToTmpTable"), "") & " (ImportID=" & CStr(tmpImportID) & ")" & vbCrLf

					'is module set to multi-upload mode?
					If NZInt(ExecSQLScalar("SELECT MultiUpload FROM tblMainImportSetup WHERE ImportID=" & SQLQuotes(strImportSetupID, DBType.DBStringN), 240, False, ""), 0) Then
						Dim strQ As String = "DECLARE @ImportRunID int, @RetMsg nvarchar(max); EXEC [dbo].[spMain_ImportStep01Begin] " & GetCurrentLoginID() & ", " &
										SQLQuotes(strImportSetupID, DBType.DBStringN) & ", " & tmpImportID & ", " & SQLQuotes(UploadedFilePath, DBType.DBStringN) & ", " &
										SQLQuotes(ImportParam1, DBType.DBStringN) & ", " & SQLQuotes(ImportParam2, DBType.DBStringN) & ", " & SQLQuotes(ImportParam3, DBType.DBStringN) & ", @ImportRunID OUTPUT, @RetMsg OUTPUT; SELECT @ImportRunID;"
						Dim ImportRunID As Integer = NZInt(ExecSQLScalar(strQ, 240, False, ""), 0)

						If ImportRunID > 0 Then

							'allow to continue to import data into tmp table - this is a little weird but in the interest of time, it's maybe the least disruptive way to handle this.
							SheetMatchCnt = 1
							SQLInsertFieldListPart = "INSERT INTO " & CheckSanitizeField(NZStr(drIS("ImportToTmpTable"), ""), False) & " ([ImportID],[SheetName]," & SQLInsertFieldListPart & ")"

							If _DoImportTblRows(tDT, ColListFieldBreakdown, tmpImportID, ImportFileNameOnly, SQLInsertFieldListPart, strError:=strError) Then
								_DoImportTxtTab = True
								'If All ok update status to Pending
								strQ = "UPDATE tblMainImportHistory SET ImportStatus='PENDING SVC',StartTime=GETDATE(),EndTime=NULL,ResultMsg='' WHERE ImportStatus='PENDING' AND ImportRunID=" & ImportRunID
								ExecSQLNonQuery(strQ, 240, False, "")
								Continue For
							Else
								strQ = "UPDATE tblMainImportHistory SET ImportStatus='ERROR',EndTime=GETDATE(),LoginID=" & GetCurrentLoginID() & ",ResultMsg='Error on importing row data (_DoImportTxtTab)' WHERE ImportRunID=" & ImportRunID
								ExecSQLNonQuery(strQ, 240, False, "")
								Exit Function
							End If
						Else
							strError &= "<li>Could not insert into tblMainImportHistory.</li>"
							strQ = "UPDATE tblMainImportSetup SET ImportStatus='ERROR',EndTime=GETDATE(),LoginID=" & GetCurrentLoginID() & ",ResultMsg='Error on logging import details and status (_DoImportTxtTab)' WHERE ImportID=" & SQLQuotes(strImportSetupID, DBType.DBStringN)
							ExecSQLNonQuery(strQ, 240, False, "")
							Exit Function
						End If
					Else
						'single batch import only
						'Update the Module import setup to pending (now the tmp table key index is available for sure).
						Dim UpdateOK As Boolean = False
						'2018-06-15 - update the import status to pending with/without additional import parameters if provided.
						'note that 3 import parameters are supported for legacy reasons,
						'and will be replaced in time with another table tblImportParam.
						'importid|ImportParameterTypeID|importparamvalue

						'try the 3-import parameter stuff.
						tmpImpSetupQ = "UPDATE tblMainImportSetup SET ImportFileName=" & SQLQuotes(UploadedFilePath, DBType.DBStringN) &
										",ImportParam1=" & SQLQuotes(ImportParam1, DBType.DBStringN) & ",ImportParam2=" & SQLQuotes(ImportParam2, DBType.DBStringN) &
										",ImportParam3=" & SQLQuotes(ImportParam3, DBType.DBStringN) &
										",TmpTblImportID=TmpTblImportID+'|'+" & SQLQuotes(tmpImportID, DBType.DBStringN) & ",ImportStatus='PENDING',StartTime=GETDATE(),LoginID=" & GetCurrentLoginID() & ",ResultMsg='' WHERE ImportID=" & SQLQuotes(NZStr(drIS("ImportID"), ""), DBType.DBStringN)
						If ExecSQLNonQuery(tmpImpSetupQ, 240, False, "") > 0 Then
							UpdateOK = True
						Else
							'if no value is provided, try the cut-down version.
							If Len(ImportParam1) = 0 AndAlso Len(ImportParam2) = 0 AndAlso Len(ImportParam3) = 0 Then
								tmpImpSetupQ = "UPDATE tblMainImportSetup SET ImportFileName=" & SQLQuotes(UploadedFilePath, DBType.DBStringN) &
										",TmpTblImportID=TmpTblImportID+'|'+" & SQLQuotes(tmpImportID, DBType.DBStringN) & ",ImportStatus='PENDING',StartTime=GETDATE(),LoginID=" & GetCurrentLoginID() & ",ResultMsg='' WHERE ImportID=" & SQLQuotes(NZStr(drIS("ImportID"), ""), DBType.DBStringN)
								If ExecSQLNonQuery(tmpImpSetupQ, 240, False, "") > 0 Then
									UpdateOK = True
								End If
							End If
						End If
						If UpdateOK Then
							' SheetMatchCnt is set rather than incremented: a single file counts
							' as one match however many setup rows accept it.
							SheetMatchCnt = 1
							SQLInsertFieldListPart = "INSERT INTO " & CheckSanitizeField(NZStr(drIS("ImportToTmpTable"), ""), False) & " ([ImportID],[SheetName]," & SQLInsertFieldListPart & ")"
							If _DoImportTblRows(tDT, ColListFieldBreakdown, tmpImportID, ImportFileNameOnly, SQLInsertFieldListPart, strError:=strError) Then
								_DoImportTxtTab = True
								Continue For
							Else
								tmpImpSetupQ = "UPDATE tblMainImportSetup SET ImportStatus='ERROR',EndTime=GETDATE(),LoginID=" & GetCurrentLoginID() & ",ResultMsg='Error on importing row data (_DoImportTxtTab)' WHERE ImportID=" & SQLQuotes(NZStr(drIS("ImportID"), ""), DBType.DBStringN)
								ExecSQLNonQuery(tmpImpSetupQ, 240, False, "")
								Exit Function
							End If
						Else
							strError &= "<li>Could not update tblMainImportSetup.</li>"
							tmpImpSetupQ = "UPDATE tblMainImportSetup SET ImportStatus='ERROR',EndTime=GETDATE(),LoginID=" & GetCurrentLoginID() & ",ResultMsg='Error on logging import details and status (_DoImportTxtTab)' WHERE ImportID=" & SQLQuotes(NZStr(drIS("ImportID"), ""), DBType.DBStringN)
							ExecSQLNonQuery(tmpImpSetupQ, 240, False, "")
							Exit Function
						End If
					End If
				End If
			End If
		Next

		Exit Function
ErrHndl:
		strError &= "<li>Error " & Err.Number & " in _DoImportTxtTab: " & System.Web.HttpUtility.HtmlEncode(Err.Description) & "</li>"
		ImportLog("modImport->_DoImportTxtTab:" & vbCrLf & strError, 0)
		ImportLog("modImport->_DoImportTxtTab SheetMatchDetails:" & vbCrLf & SheetMatchDetails, 0)
		If gp IsNot Nothing Then gp.Dispose()
	End Function

	''' <summary>
	''' Values are taken by position: Fields(i) names the target column for column i of Tbl, and
	''' _CheckMatchingFields made the two counts equal. Returns False if any row failed or no row
	''' was inserted; rows already inserted are not removed here.
	''' </summary>
	Private Function _DoImportTblRows(ByRef Tbl As DataTable, ByVal Fields() As String, ByVal ImportID As Integer, ByVal TblIdentifier As String, ByVal strInsPart As String, Optional ExitOnConsecutiveErrorCnt As Integer = 10, Optional ByRef strError As String = "") As Boolean
		Dim rw As Integer = 0
		Dim rwimpok As Integer = 0
		Dim ErrCnt As Integer = 0
		Dim FailedEmptyIDCnt As Integer = 0
		Dim HadError As Boolean = False
		ImportLog("modImport._DoImportTblRows v2 Begin ImportID:" & ImportID & ", TblIdentifier:" & TblIdentifier & ", strInsPart:" & strInsPart & ", strError:" & strError, 0)
		Try
			If Tbl IsNot Nothing Then
				For Each dr As DataRow In Tbl.Rows
					rw += 1

					Dim strInsData As String = String.Empty
					' The loop stops once 10 rows in a row are blank or fail, and a successful
					' insert resets the count. Ten blank rows therefore end the read even if data
					' follows them.
					If ErrCnt >= 10 Then
						If rwimpok = 0 Then
							'no imports work, just leave this FnC
							strError &= "<li>Unable to process any further, terminated after " & ExitOnConsecutiveErrorCnt & " consecutive import errors. (" & System.Web.HttpUtility.HtmlEncode(TblIdentifier) & ")</li>"
							'next import on the NEXT TABLE.
							ImportLog("ImportData> Break after 10 consecutive errors", 0)
						Else
							ImportLog("ImportData> Break after 10 consecutive errors - probably end of import data", 0)
						End If
						Exit For
					End If
					FailedEmptyIDCnt = 0
					For i As Integer = LBound(Fields) To UBound(Fields)
						'go thru each field to set the data values
						'20100330 - internet would be best to handle for those few table(s) that use encryption in the table itself.
						'Putting the encryption at SetSQLData is a bit more risky as that is only set in one place. Here we can put it
						' in 2 checks - for the csv and also for the upload and db insert respectively, depending on the field type.
						' for now we'll make use of a naming convenience, but it's only perhaps for a handful of tables in our system.
						' we could also (if future probs really arise) implement a lookup evaluation check that for a table.colummn.name
						' would hold a 'special' handling (let's call it type conversion). The concept being, this provides the ability
						' to do a special type of conversion when data moves to the import log or back to the table after importing.
						If Fields(i).EndsWith("_RSA-EncB64") Then
							' Fields whose definition name ends in _RSA-EncB64 are stored
							' encrypted as Base64. The blank-row test below still looks at the
							' plain value.
							strInsData &= IIf(Len(strInsData) > 0, ",", "") & _
								SQLQuotes(RSAEncryption.RSA_EncryptToBase64(NZStr(dr.Item(i), "")), DBType.DBStringN)
						Else
							strInsData &= IIf(Len(strInsData) > 0, ",", "") & _
								SQLQuotes(NZStr(dr.Item(i), ""), DBType.DBStringN)
						End If
						If Len(NZStr(dr.Item(i), "")) = 0 Then
							FailedEmptyIDCnt += 1
						End If
					Next

					' A row is skipped only when every field is empty. A skipped row counts toward
					' the stop limit but does not set HadError.
					If FailedEmptyIDCnt < Fields.Count Then

						' ImportID and the sheet or file name come first so they line up with
						' [ImportID],[SheetName] in strInsPart.
						If Len(strInsData) > 0 Then strInsData = " VALUES (" & ImportID & "," & SQLQuotes(TblIdentifier, DBType.DBStringN) & "," & strInsData & ")"
						Dim ExecRes As String = ""

						If ExecSQLNonQuery(strInsPart & strInsData, 240, False, ExecRes) > 0 Then
							rwimpok += 1
							ErrCnt = 0
						Else
							' The rejected VALUES text holds uploaded cell data, so it is encoded
							' before going into the HTML error list.
							strError &= "<li>Error importing row " & rw & " because " & System.Web.HttpUtility.HtmlEncode(ExecRes) & " (" & System.Web.HttpUtility.HtmlEncode(strInsData) & ")</li>"
							ImportLog("modImport._DoImportTblRows !!!Failed import script:" & strInsPart & strInsData & vbCrLf & vbCrLf & "Error importing row " & rw & " because " & ExecRes, 0)
							ErrCnt += 1
							HadError = True
						End If
					Else
						ErrCnt += 1
					End If
				Next
			End If
			If HadError Then
				ImportLog("ImportData> Had errors (return false)", 0)
				Return False
			ElseIf rwimpok <= 0 Then
				ImportLog("ImportData> No importable rows (return false)", 0)
				Return False
			Else
				ImportLog("ImportData> All ok (return true)", 0)
				Return True
			End If
		Catch ex As Exception
			ImportLog("ImportData> Exception thrown (return false)", 0)
			ImportLog("modData->_DoImportTblRows->ex.Message:" & ex.Message, 0)
			Return False
		End Try
	End Function

	''' <summary>
	''' Writes only when the level is at or below modLogging._DebugLvl, so level 0 messages are
	''' written at any debug setting of zero or more. There is one file per day under LogDir, opened
	''' for append and closed on each call.
	''' </summary>
	Friend Function ImportLog(strData As String, Optional LogIfUnderOrEqualDebugLvl As Integer = 0) As Boolean
		If LogIfUnderOrEqualDebugLvl <= modLogging._DebugLvl Then
			Dim tLogFileLocation As String = LogDir & "\SyveVex_modImport_" & Format(Today, "yyyyMMdd") & ".txt"
			Dim oWrite As System.IO.TextWriter = System.IO.File.AppendText(tLogFileLocation)
			oWrite.Write(Now & " -> " & strData & vbCrLf)
			oWrite.Close()
		End If
	End Function

End Module
