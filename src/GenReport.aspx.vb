''' <summary>
''' Serves a generated report for the report id (RID) and key (PKey) given in the query string.
''' Page_Load loads nine report parameters from PrintMain's stored value split on "|", or from the
''' Cache when nothing is stored. It then checks that the key begins with the current login id and a
''' hyphen, and calls PrintMain.RequestGenReport2. The result is written back as text, or passed to
''' SendFile when Output is "xls". Every other outcome, errors included, ends the response through
''' WriteTextAndEnd, which also logs the message it is given.
''' </summary>
Public Class GenReport
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strFile As String
        ' Nine slots match the nine parameters passed to RequestGenReport2; a stored value that
        ' splits into fewer parts raises an index error, handled at L0.
        Dim varGenTemp() As String = {"", "", "", "", "", "", "", "", ""}
        Dim Unset As Boolean
        Dim strPKey As String
        Dim strRID As String
        Dim strErr As String
        Dim strOutput As String
        On Error GoTo L0
        strPKey = Request.QueryString("PKey")
        strRID = Request.QueryString("RID")
        If Len(strRID) > 0 Then
            If Len(strPKey) > 0 Then
                If Len(PrintMain.GetDataValue(strPKey)) <= 0 Then
                    '     Get from Caching
                    varGenTemp = CType(Cache(strPKey), String())
                    modMain.ModuleLog("tblMainTempStore not found", modLogging.SeverityLvl.ErrorNotify, False, False)
                Else
                    ' Get from DB
                    varGenTemp = Split(PrintMain.GetDataValue(strPKey), "|")
                End If
                ' InStr returns 1 only when the key starts with the login id plus "-", so "42-abc"
                ' passes for login 42 but "142-abc" does not.
                If InStr(strPKey, IGWebAppSecure.Main.GetCurrentLoginID() & "-") <> 1 Then
                    WriteTextAndEnd("", "Report not requested by current login context") : Exit Sub
                End If
            Else
                WriteTextAndEnd("", "SyveVex.GenReport.aspx Error - Cache Object " & strPKey & " not found!") : Exit Sub
            End If
            ' An empty recipient filter becomes a wildcard for this call only; Unset makes sure
            ' the session value is emptied again afterwards.
            If Len(CType(Session("RecipientString"), String)) = 0 Then
                Unset = True
                Session("RecipientString") = "Target LIKE N'%'"
            End If
            strErr = ""
            strFile = PrintMain.RequestGenReport2(strRID, ConnStr, varGenTemp(0), varGenTemp(1), _
                            varGenTemp(2), varGenTemp(3), varGenTemp(4), varGenTemp(5), _
                            varGenTemp(6), varGenTemp(7), varGenTemp(8), False, False, _
                            False, strErr, False, "")
            If Unset Then
                Session("RecipientString") = ""
            End If
            If Len(strErr) > 0 Then
                WriteTextAndEnd("", "SyveVex.GenReport Err " & Server.HtmlEncode(strErr))
            Else
                ' Lowercasing makes the check case-insensitive, so "XLS" also selects the download
                ' named after the RID.
                strOutput = LCase(Request.QueryString("Output"))
                If strOutput = "xls" Then
                    SendFile(strFile, strRID & ".xls")
                Else
                    WriteTextAndEnd(strFile, "")
                End If
            End If
        Else
            WriteTextAndEnd("", "SyveVex.GenReport Err RID or PKey not specified!")
        End If
        Exit Sub
L0:
        WriteTextAndEnd("", "SyveVex.GenReport Err " & CStr( _
            Err.Number) & " " & Err.Description)

    End Sub

    Private Sub WriteTextAndEnd(ByVal strContent As String, ByVal ErrLog As String)
        On Error GoTo L0
        ' The message is logged even when it is empty, as it is on the success path.
        modMain.ModuleLog(ErrLog, modLogging.SeverityLvl.ErrorNotify, False, False)
        Response.Clear()
        ' With no content, the cleared response is ended with an empty body.
        If Len(strContent) > 0 Then
            ' insert CompleteRequest (to prevent ThreadAbortException)
            Response.Write(strContent)
            System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
        Else
            ' remove CompleteRequest
            Response.End()
        End If
        Exit Sub
L0:
        ' Failures here are only logged, so the caller carries on as if the response had been
        ' sent.
        modMain.ModuleLog("GenReport WriteTextAndEnd Err " & CStr( _
            Err.Number) & " " & Err.Description, modLogging.SeverityLvl.ErrorNotify, False, False)
    End Sub

End Class
