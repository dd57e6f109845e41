' Builds an HTML list fragment of project counts per stage for the user home panel. It works in
' one of two modes: sales stages, whose display order is zero or below, or project stages, whose
' display order runs from 1 to 99. GenStatusCount first finds the current person role and whether
' the login holds the sales and projects admin tag. It then picks the matching query, turns each
' grouped count into a list item and adds a total line. Any exception is logged, and whatever text
' was built so far is returned.
Imports System.Web
Imports PetersDatePackage.PetersDateTime
Imports IGWebAppSecure.Secure
Imports IGWebAppSecure.User
Imports IGWebAppSecure.Main

Public Module Panels

#Region "User Home Panel - Sales/Projects"

    Friend Function GenStatusCount(ByVal SalesCnt As Boolean) As String

        Dim sRet As String = ""

        Dim dt As DataTable = Nothing
        Dim dr As DataRow
        Dim iTot As Integer = 0
        Dim iRole As Integer = 0
        Dim iRes As Integer = 0
        Dim sSQL As String = String.Empty

        Try
            ' A role ID of zero or less leaves sSQL empty, because neither branch below builds a
            ' query.
            iRole = iContact.iContact.GetCurrentRoleID(iContact.iContactPickerTextBox.PickerType.Person)

            ' Matches a role with no organisation that belongs to the person with the current
            ' login and whose tag is granted the 'Sec:SnPAdmin' entry. TOP(1) 1 yields a single 1
            ' or no row.
            Dim sAdminSQL As String = "SELECT TOP(1) 1 FROM tblPJTProjectSecurity PS" &
                " INNER JOIN tblCtcRoleTags RT ON RT.TagName=PS.TagName" &
                " INNER JOIN tblCtcRoles R ON R.RoleID=RT.RoleID" &
                " INNER JOIN tblCtcPersons P ON P.PersonID=R.PersonID" &
                " WHERE LEN(ISNULL(R.Organisation,''))=0" &
                " AND P.LoginID=" & SQLQuotes(GetCurrentLoginID(), DBType.DBNumeric) & " AND PS.ProjectID='Sec:SnPAdmin'"

            ' A missing row gives 0. A result of 1 (a sales and projects admin) counts every project in
            ' the matching stages; otherwise the fnPJT_IsMyProject filter keeps the current role's own.
            iRes = NZInt(ExecSQLScalar(sAdminSQL, 240, False, ""), 0)

            ' Only the stage filter differs between the branches. For example, a stage with
            ' DispOrder -1 counts as sales, one with 5 counts as a project, and one with 100
            ' counts in neither.
            If SalesCnt And iRole > 0 Then
                sSQL = "SELECT PS.[Description],COUNT(DISTINCT VSP.ProjectID) AS PjtCnt" &
                    " FROM vwPJTSales_Projects VSP" &
                    " INNER JOIN tblPJTProjectStages PS ON PS.ItemKey=VSP.Sts" &
                    " WHERE PS.DispOrder<=0" & IIf(iRes <> 1, " AND dbo.fnPJT_IsMyProject(VSP.ProjectID," & iRole & ",'')=1", "") &
                    " GROUP BY PS.Description"
            ElseIf Not SalesCnt And iRole > 0 Then
                sSQL = "SELECT PS.[Description],COUNT(DISTINCT VSP.ProjectID) AS PjtCnt" &
                    " FROM vwPJTSales_Projects VSP" &
                    " INNER JOIN tblPJTProjectStages PS ON PS.ItemKey=VSP.Sts" &
                    " WHERE PS.DispOrder>0 AND PS.DispOrder<100" & IIf(iRes <> 1, " AND dbo.fnPJT_IsMyProject(VSP.ProjectID," & iRole & ",'')=1", "") &
                    " GROUP BY PS.Description"
            End If

            ' Each row becomes an item with the stage description and its count. For example, rows
            ' Quote 3 and Tender 2 give two items and then "Sales total: 5".
            If ExecSQLDR(sSQL, dt, 240, False, "") > 0 Then
                For Each dr In dt.Rows
                    sRet &= vbNewLine & "<li>" & NZStr(dr("Description"), "") & ": " _
                        & NZInt(dr("PjtCnt"), 0) & "</li>"
                    iTot += NZInt(dr("PjtCnt"), 0)
                Next
                If SalesCnt Then
                    sRet &= vbNewLine & "<li>Sales total: " & iTot & "</li>"
                Else
                    sRet &= vbNewLine & "<li>Projects total: " & iTot & "</li>"
                End If
            Else
                ' With no rows the text is replaced by a single item rather than appended to.
                If SalesCnt Then
                    sRet = "<li>No pending sales</li>"
                Else
                    sRet = "<li>No ongoing projects</li>"
                End If
            End If

        Catch ex As Exception
            ' The error is logged rather than rethrown, so the caller still gets a partial or
            ' empty list.
            ModuleLog("Panels> GenStatusCount> ex.Message> " & ex.Message, SeverityLvl.ErrorNotify, False, False)
        End Try

        Return sRet

    End Function

#End Region

End Module
