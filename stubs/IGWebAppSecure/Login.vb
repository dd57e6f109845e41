' Stand-in for IGWebAppSecure's sign-in page (Security/Login.ashx, mapped in web.config): ?LoginName=… (GET or POST)
' signs that login of tblSecLogins in for this ASP.NET session and records the session in tblSecSessions. As
' Security/Impersonate.aspx, ?ImpKey=… signs in the login of that tblSecImpersonationKeys key while it is valid.
Imports System.Web.SessionState
Imports IGWebAppSecure.User

Namespace IGWebAppSecure.Secure

  Public Class LoginHandler
    Implements IHttpHandler, IRequiresSessionState

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
      Dim Name As String = If(context.Request("LoginName"), ""), Key As String = If(context.Request("ImpKey"), "")
      Dim dt As DataTable = Main.Qry("SELECT LoginID, LoginName, DispName, FirstName, LastName FROM tblSecLogins WHERE (LoginName=@p0 OR LoginID IN (SELECT LoginID FROM tblSecImpersonationKeys WHERE ImpKey=@p1 AND ExpiresOn>@p2)) AND ISNULL(Disabled,0)=0", Name, Key, Now)
      context.Response.ContentType = "text/plain"
      If Name & Key = "" OrElse dt.Rows.Count = 0 Then
        context.Response.StatusCode = 403
        context.Response.Write("Unknown login")
        Return
      End If
      Dim r As DataRow = dt.Rows(0)
      Dim ID As Integer = CInt(r("LoginID"))
      Dim Disp As String = If(IsDBNull(r("DispName")), "", CStr(r("DispName")))
      If Disp = "" Then Disp = Trim(r("FirstName").ToString() & " " & r("LastName").ToString())
      Dim s As HttpSessionState = context.Session
      s(SessionKeys.LoginID) = ID
      s(SessionKeys.LoginName) = CStr(r("LoginName"))
      s(SessionKeys.DispName) = Disp
      Dim Rcpt As String = "ISNULL(Target,N'')=N''"
      For Each n As String In {CStr(r("LoginName"))}.Concat( _
          From g As DataRow In Main.Qry("SELECT g.GroupName FROM tblSecGroups g INNER JOIN tblSecGroupMembers m ON m.GroupID=g.GroupID WHERE m.LoginID=@p0", ID).Rows _
          Select CStr(g(0)))
        Rcpt &= " OR Target LIKE N'%|" & Replace(n, "'", "''") & "|%'"
      Next
      s("RecipientString") = "(" & Rcpt & ")"
      Main.Qry("UPDATE tblSecSessions SET LogOutDate=@p1 WHERE SessionID=@p0 AND LogOutDate IS NULL", s.SessionID, Now)
      Main.Qry("INSERT INTO tblSecSessions (LoginID, SessionID, LogInDate) VALUES (@p0, @p1, @p2)", ID, s.SessionID, Now)
      context.Response.Write("OK " & ID)
    End Sub

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
      Get
        Return True
      End Get
    End Property
  End Class

End Namespace
