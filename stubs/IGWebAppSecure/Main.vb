' Stand-in for IGWebAppSecure (the suite's sign-in service), module Main: the signed-in login from the ASP.NET
' session, access and groups from tblSecPageAccess / tblSecGroups / tblSecGroupMembers, impersonation keys.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports IGWebAppSecure.User

Namespace IGWebAppSecure

  Public Module Main

    Friend Function Qry(ByVal SQL As String, ParamArray Args() As Object) As DataTable
      Using cn As New SqlConnection(ConfigurationManager.ConnectionStrings("AppConnectionString").ConnectionString), _
            cmd As New SqlCommand(SQL, cn)
        For i As Integer = 0 To Args.Length - 1
          cmd.Parameters.AddWithValue("@p" & i, If(Args(i), DBNull.Value))
        Next
        Dim dt As New DataTable
        cn.Open()
        dt.Load(cmd.ExecuteReader())
        Return dt
      End Using
    End Function

    Private Function SessionItem(ByVal Key As String) As Object
      Dim ctx As HttpContext = HttpContext.Current
      If ctx Is Nothing OrElse ctx.Session Is Nothing Then Return Nothing
      Return ctx.Session(Key)
    End Function

    Public Function GetCurrentLoginID() As Integer
      Dim v As Object = SessionItem(SessionKeys.LoginID)
      Return If(v Is Nothing, 0, CInt(v))
    End Function

    Public Function GetCurrentUserName() As String
      Return CStr(If(SessionItem(SessionKeys.LoginName), ""))
    End Function

    Public Function GetCurrentDispName() As String
      Return CStr(If(SessionItem(SessionKeys.DispName), ""))
    End Function

    Public Function GetReqAppPath() As String
      Return If(HttpRuntime.AppDomainAppVirtualPath, "").TrimEnd("/"c)
    End Function

    Public Function GetCurrentSkinPath() As String
      Return GetReqAppPath() & "/Skins/Default"
    End Function

    ' A page listed in tblSecPageAccess is open to the members of its groups; any other page to any signed-in login.
    Public Function CheckMyAccess(ByVal PagePath As String, Optional ByVal Flag As Boolean = True) As Boolean
      Dim LoginID As Integer = GetCurrentLoginID()
      If LoginID <= 0 Then Return False
      Dim p As String = Regex.Replace(If(PagePath, ""), "[?#].*$", "").TrimStart("~"c)
      Dim app As String = GetReqAppPath()
      If app.Length > 0 AndAlso p.StartsWith(app & "/", StringComparison.OrdinalIgnoreCase) Then p = p.Substring(app.Length)
      If Not p.StartsWith("/") Then p = "/" & p
      Dim dt As DataTable = Qry("SELECT COUNT(*), SUM(CASE WHEN GroupID IN (SELECT GroupID FROM tblSecGroupMembers WHERE LoginID=@p1) THEN 1 ELSE 0 END) FROM tblSecPageAccess WHERE PagePath=@p0", p, LoginID)
      Return CInt(dt.Rows(0)(0)) = 0 OrElse CInt(If(IsDBNull(dt.Rows(0)(1)), 0, dt.Rows(0)(1))) > 0
    End Function

    Public Function IsUserInGroup(ByVal LoginID As Integer, ByVal GroupName As String) As Boolean
      Return CInt(Qry("SELECT COUNT(*) FROM tblSecGroupMembers m INNER JOIN tblSecGroups g ON g.GroupID=m.GroupID WHERE m.LoginID=@p0 AND g.GroupName=@p1", LoginID, GroupName).Rows(0)(0)) > 0
    End Function

    Public Function GenImpersonationKey2(ByVal LoginID As Integer, ByVal ValidMinutes As Integer, ByVal Purpose As String) As String
      Dim Key As String = Guid.NewGuid().ToString("N")
      Qry("INSERT INTO tblSecImpersonationKeys (ImpKey, LoginID, ExpiresOn) VALUES (@p0, @p1, @p2)", Key, LoginID, Now.AddMinutes(ValidMinutes))
      Return Key
    End Function

    Public Sub DelImpersonationKey2(ByVal Key As String)
      Qry("DELETE FROM tblSecImpersonationKeys WHERE ImpKey=@p0", Key)
    End Sub

    Private Function OpenJS(ByVal url As String, ByVal windowID As String, ByVal width As Integer, ByVal height As Integer, _
        ByVal resizable As Boolean, ByVal scrollbars As Boolean, ByVal statusbar As Boolean, ByVal forcefocus As Boolean) As String
      Dim w As String = Regex.Replace(If(windowID, ""), "\W", "")
      If w = "" OrElse Char.IsDigit(w(0)) Then w = "w" & w
      Return If(forcefocus, "var " & w & "=", "") & "window.open('" & url & "','" & w & "','width=" & width & ",height=" & height & _
        ",resizable=" & If(resizable, "yes", "no") & ",scrollbars=" & If(scrollbars, "yes", "no") & ",status=" & If(statusbar, "yes", "no") & "');" & _
        If(forcefocus, w & ".focus();", "")
    End Function

    Public Function JSPopupWindowCall(ByVal url As String, ByVal windowID As String, ByVal width As Integer, ByVal height As Integer, _
        ByVal resizable As Boolean, ByVal scrollbars As Boolean, Optional ByVal statusbar As Boolean = False, Optional ByVal forcefocus As Boolean = True) As String
      Return OpenJS(url, windowID, width, height, resizable, scrollbars, statusbar, forcefocus)
    End Function

    Public Function JSPopupWindowHTML(ByVal url As String, ByVal windowID As String, ByVal caption As String, ByVal width As Integer, ByVal height As Integer, _
        ByVal resizable As Boolean, ByVal scrollbars As Boolean, Optional ByVal statusbar As Boolean = False, Optional ByVal forcefocus As Boolean = True, _
        Optional ByVal CssStyle As String = "") As String
      Return "<a href=""javascript:;"" onclick=""" & HttpUtility.HtmlAttributeEncode(OpenJS(url, windowID, width, height, resizable, scrollbars, statusbar, forcefocus)) & """" & _
        If(Len(CssStyle) > 0, " class=""" & CssStyle & """", "") & ">" & caption & "</a>"
    End Function

  End Module

  ' A LinkButton that hides itself (before the page's Load) when the signed-in login may not open its PostBackUrl.
  Public Class RedirectLinkButton
    Inherits LinkButton
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
      MyBase.OnInit(e)
      If Len(PostBackUrl) > 0 AndAlso Not CheckMyAccess(PostBackUrl, True) Then Visible = False
    End Sub
  End Class

End Namespace

Namespace IGWebAppSecure.User
  Public NotInheritable Class SessionKeys
    Public Const LoginID As String = "LoginID", LoginName As String = "LoginName", DispName As String = "DispName"
  End Class
End Namespace
