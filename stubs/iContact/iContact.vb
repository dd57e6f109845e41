' Stand-in for the iContact CRM module: the signed-in login's person/role and its events and tasks, kept in
' tblCtcPersons, tblCtcRoles, tblCtcContact and tblCtcLookup of the application database.
Imports System.Configuration
Imports System.Data.SqlClient

Namespace iContact
    Public Module iContact
        Friend Function LoginID() As Integer
            Dim c As HttpContext = HttpContext.Current
            If c Is Nothing OrElse c.Session Is Nothing Then Return 0
            Return Val(c.Session("LoginID") & "")
        End Function

        Friend Function Query(ByVal SQL As String, ByVal Args As IList(Of Object)) As DataTable
            Dim dt As New DataTable
            Using cn As New SqlConnection(ConfigurationManager.ConnectionStrings("AppConnectionString").ConnectionString), cmd As New SqlCommand(SQL, cn), da As New SqlDataAdapter(cmd)
                For i As Integer = 0 To Args.Count - 1
                    cmd.Parameters.AddWithValue("@p" & i, Args(i))
                Next
                da.Fill(dt)
            End Using
            Return dt
        End Function

        Friend Function Scalar(ByVal SQL As String, ByVal ParamArray Args() As Object) As Integer
            Dim dt As DataTable = Query(SQL, Args)
            If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return 0
            Return Val(dt.Rows(0)(0) & "")
        End Function

        Public Function GetCurrentRoleID(Optional ByVal PType As iContactPickerTextBox.PickerType = iContactPickerTextBox.PickerType.Person) As Integer
            Return Scalar("SELECT TOP 1 R.RoleID FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON P.PersonID=R.PersonID WHERE P.LoginID=@p0 AND LEN(ISNULL(R.Organisation,''))" & IIf(PType = iContactPickerTextBox.PickerType.Person, "=0", ">0") & " ORDER BY R.RoleID", LoginID())
        End Function

        ' Makes sure the signed-in login has a person and a personal role (named RoleName) and returns the PersonID.
        Public Function EnsureCurrentPersonRoleContact(ByVal RoleName As String, ByRef ErrMsg As String) As Integer
            Dim L As Integer = LoginID()
            If L <= 0 Then ErrMsg = "Not signed in." : Return 0
            Try
                Dim PID As Integer = Scalar("SELECT PersonID FROM tblCtcPersons WHERE LoginID=@p0", L)
                If PID = 0 Then PID = Scalar("INSERT INTO tblCtcPersons (LoginID, FirstName, LastName) VALUES (@p0, (SELECT FirstName FROM tblSecLogins WHERE LoginID=@p0), (SELECT LastName FROM tblSecLogins WHERE LoginID=@p0)); SELECT SCOPE_IDENTITY()", L)
                If Scalar("SELECT COUNT(*) FROM tblCtcRoles WHERE PersonID=@p0 AND LEN(ISNULL(Organisation,''))=0", PID) = 0 Then
                    Scalar("INSERT INTO tblCtcRoles (PersonID, Organisation, RoleName) VALUES (@p0, N'', @p1)", PID, RoleName)
                End If
                Return PID
            Catch ex As Exception
                ErrMsg = ex.Message
                Return 0
            End Try
        End Function
    End Module

    Public Class iContactPickerTextBox
        Public Enum PickerType
            Person
            Organisation
        End Enum
    End Class

    Public Class CtcComms
        ' Events of the role whose TargetDate falls in StartDate..EndDate (whole days).
        Public Shared Function GetEventList2(ByVal StartDate As Date, ByVal EndDate As Date, ByVal RoleID As Integer, Optional ByVal Status As String = "", Optional ByVal HideStatus As String = "", Optional ByVal Reserved As Object = Nothing, Optional ByRef DT As DataTable = Nothing, Optional ByVal Columns As String = "", Optional ByVal OrderBy As String = "", Optional ByVal MaxRows As Integer = 0, Optional ByRef ErrMsg As String = "") As Integer
            Return GetList(False, StartDate, EndDate, RoleID, Status, HideStatus, DT, Columns, OrderBy, MaxRows, ErrMsg)
        End Function

        ' Tasks of the role due by the end of EndDate: overdue ones and those without an EndDate included.
        Public Shared Function GetTaskList2(ByVal StartDate As Date, ByVal EndDate As Date, ByVal RoleID As Integer, Optional ByVal Status As String = "", Optional ByVal HideStatus As String = "", Optional ByVal Reserved As Object = Nothing, Optional ByRef DT As DataTable = Nothing, Optional ByVal Columns As String = "", Optional ByVal OrderBy As String = "", Optional ByVal MaxRows As Integer = 0, Optional ByRef ErrMsg As String = "") As Integer
            Return GetList(True, StartDate, EndDate, RoleID, Status, HideStatus, DT, Columns, OrderBy, MaxRows, ErrMsg)
        End Function

        ' The shared calendar's role: tblCtcLookup CommonCalendar/<Key>.
        Public Shared Function getCommonCalenderRoleID(ByVal Key As String) As Integer
            Return Scalar("SELECT TOP 1 Description FROM tblCtcLookup WHERE LookupCat=N'CommonCalendar' AND LookupKey=@p0", Key)
        End Function

        Private Shared Function P(ByVal Args As List(Of Object), ByVal Value As Object) As String
            Args.Add(Value)
            Return "@p" & (Args.Count - 1)
        End Function

        Private Shared Function GetList(ByVal IsTask As Boolean, ByVal StartDate As Date, ByVal EndDate As Date, ByVal RoleID As Integer, ByVal Status As String, ByVal HideStatus As String, ByRef DT As DataTable, ByVal Columns As String, ByVal OrderBy As String, ByVal MaxRows As Integer, ByRef ErrMsg As String) As Integer
            Dim a As New List(Of Object)
            Dim W As String = " WHERE tblCtcContact.ContactType=" & P(a, IIf(IsTask, "T", "E")) & " AND tblCtcContact.RoleID=" & P(a, RoleID)
            If IsTask Then
                W &= " AND (tblCtcContact.EndDate IS NULL OR tblCtcContact.EndDate<" & P(a, EndDate.Date.AddDays(1)) & ")"
            Else
                W &= " AND tblCtcContact.TargetDate>=" & P(a, StartDate.Date) & " AND tblCtcContact.TargetDate<" & P(a, EndDate.Date.AddDays(1))
            End If
            If Len(Status) > 0 Then W &= " AND ISNULL(tblCtcContact.OStatus,'') IN (" & String.Join(",", Split(Status, "|").Select(Function(s) P(a, s)).ToArray()) & ")"
            If Len(HideStatus) > 0 Then W &= " AND ISNULL(tblCtcContact.OStatus,'') NOT IN (" & String.Join(",", Split(HideStatus, "|").Select(Function(s) P(a, s)).ToArray()) & ")"
            If Len(Columns) = 0 Then Columns = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus"
            If Len(OrderBy) = 0 Then OrderBy = IIf(IsTask, "tblCtcContact.EndDate", "tblCtcContact.TargetDate")
            Try
                DT = Query("SELECT " & IIf(MaxRows > 0, "TOP " & MaxRows & " ", "") & Columns & " FROM tblCtcContact" & W & " ORDER BY " & OrderBy, a)
                Return DT.Rows.Count
            Catch ex As Exception
                ErrMsg = ex.Message
                Return -1
            End Try
        End Function
    End Class
End Namespace
