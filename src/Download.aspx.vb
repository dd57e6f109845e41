Imports System.IO
Imports System.Web
Imports Telerik.Web
''' <summary>
''' Page that serves the output file of a queued report job named by the Job query value. Until the
''' job row has a ProcessedDate, it shows a wait message that refreshes itself.
''' </summary>
Public Class FetchExtCrystalRpt : Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
	End Sub

	'The following placeholder declaration is required by the Web Form Designer.
	Private designerPlaceholderDeclaration As System.Object

#End Region

	Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Dim mdtQueue As System.Data.DataTable = Nothing
		Dim mclsPrint As clsPrint = Nothing
		' Any Job value that does not read as a number above 0 ends in the Err 3 message.
		Dim mlngJob As Integer = NZInt(Request.QueryString("Job"), 0)
		Dim msFetchURL As String = String.Empty
		Dim msSQL As String
		Dim mlPJobID As Integer
		Dim msOutFile As String

		If mlngJob > 0 Then
			' When DontChkSession is False, the lookup also requires the row's SessionID to match
			' the current session. A job is then found only from the session that queued it.
			If DontChkSession Then
				msSQL = "SELECT OutputFile, ProcessedDate FROM tblCRJobQueue WHERE (CRJobID=" & mlngJob & ")"
			Else
				msSQL = "SELECT OutputFile, ProcessedDate FROM tblCRJobQueue WHERE " & _
						"(CRJobID=" & mlngJob & ") AND " & _
						"(SessionID=" & SQLQuotes(Session.SessionID, DBType.DBStringN) & ")"
			End If
			' A result above zero is taken to mean the job row is present, and Rows(0) is read
			' only inside this branch.
			If ExecSQLDRSvc(msSQL, mdtQueue, 240, False) > 0 Then

				'---Is there now a URL to this file?
				If IsDBNull(mdtQueue.Rows(0)("ProcessedDate")) Then
					'Get queue info
					Dim mlrtn As Integer = NZInt(ExecSQLScalarSvc("SELECT Count(CRJobID) as QCnt FROM tblCRJobQueue WHERE (ProcessedDate IS NULL) AND (CRJobID<" & mlngJob & ")", 240, False), 0)
					' The count is the number of unprocessed jobs with a lower CRJobID, meaning
					' those ahead of this one. The external host is woken only when at least one
					' job is waiting ahead.
					Select Case mlrtn
						Case 0
							Response.Write("Please wait... currently processing your Crystal Report request.")
						Case 1
							mclsPrint = New clsPrint(ExtAppHostAddr, ExtAppHostPort)
							mclsPrint.WakeServer()
							Response.Write("Please wait... there is 1 job currently ahead of you in the Crystal Report queue.")
						Case Else
							mclsPrint = New clsPrint(ExtAppHostAddr, ExtAppHostPort)
							mclsPrint.WakeServer()
							Response.Write("Please wait... there are " & mlrtn & " jobs currently ahead of you in the Crystal Report queue.")
					End Select
					' The refresh delay in seconds is the queue count plus 3, capped at 10: 0
					' ahead gives 3, 4 ahead gives 7, and 9 ahead gives 12, which is cut to 10.
					' The empty URL in the META tag reloads this same address, so the check runs
					' again.
					mlrtn = mlrtn + 3
					If mlrtn > 10 Then mlrtn = 10
					Response.Write("<META HTTP-EQUIV=Refresh CONTENT='" & mlrtn & "; URL='>")
				Else
					' A null OutputFile becomes an empty string, which fails the length test below
					' and gives Err 1.
					msOutFile = NZStr(mdtQueue.Rows(0)("OutputFile"), "")

					If Len(msOutFile) > 0 And File.Exists(msOutFile) Then
						' The download name is the text after the last backslash, so C:\Out\r.pdf
						' gives r.pdf. If DownloadFile fails, the message it appended to
						' msFetchURL is written instead.
						If Not DownloadFile(msOutFile, Mid(msOutFile, InStrRev(msOutFile, "\") + 1), True, msFetchURL) Then Response.Write(msFetchURL)
					Else
						Response.Write("Err 1 - Invalid Crystal Report job number or Crystal Report job has expired.")
					End If
				End If
			Else
				Response.Write("Err 2 - Invalid Crystal Report job number or Crystal Report job has expired.")
			End If
		Else
			Response.Write("Err 3 - Invalid Crystal Report job number or Crystal Report job has expired.")
		End If

		' The print client exists only when a job was ahead in the queue, so it is terminated here
		' only in that case.
		If mclsPrint IsNot Nothing Then
			mclsPrint.Terminate()
			mclsPrint = Nothing
		End If
		mdtQueue = Nothing

	End Sub

	''' <summary>
	''' Clears the response, sets the content type and headers, then hands the bytes to BitTransmit.
	''' It returns False, with a message appended to ErrMsg, on any exception other than the thread
	''' abort raised when the response is ended.
	''' </summary>
	Friend Function DownloadFile(ByVal FilePath As String, ByVal FileName As String, Optional ByVal mbView As Boolean = False, Optional ByRef ErrMsg As String = "") As Boolean
		Dim mbOK As Boolean = False
		Dim bUseTelerikUpload As Boolean = False
		Try
			Response.Clear()
			Response.ClearContent()
			Response.ClearHeaders()
			' With buffering off, each chunk written by BitTransmit goes to the client as soon as
			' it is written.
			HttpContext.Current.Response.Buffer = False
			' Finds where the extension starts: for report.pdf, InStrRev gives 7, so Mid starts at
			' 8 and yields pdf. With no dot it starts at 1 and compares the whole name, and a
			' trailing dot yields just the dot; both usually end as octet-stream.
			Dim miExt As Integer = Math.Min(InStrRev(FileName, ".") + 1, Len(FileName))
			Dim sContentType As String
			Select Case UCase(Mid(FileName, miExt))
				Case "ZIP" : sContentType = "application/x-zip-compressed"
				Case "PDF" : sContentType = "application/pdf"
				Case "GIF" : sContentType = "image/gif"
				Case "JPG" : sContentType = "image/jpeg"
				Case "HTM", "HTML" : sContentType = "text/html"
				Case "DOC" : sContentType = "application/msword"
				Case "TXT" : sContentType = "text/plain"
				Case "XLS" : sContentType = "application/vnd.ms-excel"
				Case "XLA" : sContentType = "application/vnd.ms-excel"
				Case Else : sContentType = "application/octet-stream"
			End Select
			HttpContext.Current.Response.ContentType = sContentType
			If mbView Then
				' filename* carries the name percent-encoded as UTF-8, so non-ASCII names survive
				' the header.
				HttpContext.Current.Response.AddHeader("Content-Disposition", "inline; filename*=UTF-8''" & Uri.EscapeDataString(FileName))
			Else 'Attach
				HttpContext.Current.Response.AddHeader("Content-Disposition", "attachment; filename*=UTF-8''" & Uri.EscapeDataString(FileName))
			End If

			Dim mFileinfo As New FileInfo(FilePath)
			Response.AddHeader("Content-Length", mFileinfo.Length.ToString)
			mFileinfo = Nothing

			' The flag is set False above, so the chunked BitTransmit path is the one that runs.
			If bUseTelerikUpload Then
				HttpContext.Current.Response.TransmitFile(FilePath)
				HttpContext.Current.ApplicationInstance.CompleteRequest()
				Return True
			Else
				Return BitTransmit(FilePath, ErrMsg)
			End If
		Catch ex As Exception When Not TypeOf ex Is Threading.ThreadAbortException
			ErrMsg = ErrMsg & "<LI>Unable to download file. Please try again and contact your system administrator if this problem persists."
			ModuleLog("Exception in DL file: " & ex.Message, SeverityLvl.ErrorNotify, False, False)
		End Try
	End Function

	''' <summary>
	''' Streams the file in chunks of at most 1024 bytes, then ends the response. The Finally block
	''' closes the reader and stream on every exit.
	''' </summary>
	Friend Function BitTransmit(ByVal FilePath As String, Optional ByRef ErrMsg As String = "") As Boolean
		Dim FileInfo As FileInfo = Nothing
		Dim fs As FileStream = Nothing
		Dim BR As BinaryReader = Nothing
		Dim LocalBuffer As Long = 1024
		Dim FileCurPos As Long = 0
		Dim FileLength As Long = 0

		Try
			FileInfo = New FileInfo(FilePath)
			fs = New FileStream(FileInfo.FullName, FileMode.Open, FileAccess.Read)
			FileCurPos = 0
			FileLength = fs.Length
			BR = New BinaryReader(fs)
			FileCurPos = 0
			Do While FileCurPos < FileLength
				' The last chunk is cut to what remains, so a 2500-byte file is sent as 1024, 1024
				' and 452 bytes.
				If FileLength < FileCurPos + LocalBuffer Then LocalBuffer = FileLength - FileCurPos
				HttpContext.Current.Response.BinaryWrite(BR.ReadBytes(CInt(LocalBuffer)))
				FileCurPos = FileCurPos + LocalBuffer
			Loop
			fs.Close()
			fs = Nothing
			BitTransmit = True
			' Response.End raises ThreadAbortException to stop the page. The When filter lets it
			' pass unlogged, so a completed transfer is not reported as an error.
			HttpContext.Current.Response.End()
		Catch ex As Exception When Not TypeOf ex Is Threading.ThreadAbortException
			ErrMsg = ErrMsg & "<LI>Unable to download file. Please try again and contact your system administrator if this problem persists."
			ModuleLog("Exception in DL file: " & ex.Message, SeverityLvl.ErrorNotify, False, False)
		Finally
			If BR IsNot Nothing Then
				BR.Close()
				BR = Nothing
			End If
			If fs IsNot Nothing Then
				fs.Close()
				fs = Nothing
			End If
			If FileInfo IsNot Nothing Then
				FileInfo = Nothing
			End If
		End Try
	End Function


End Class
