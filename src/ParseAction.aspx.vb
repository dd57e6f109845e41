' Code-behind of ShortcutMgr/ParseAction.aspx: runs the shortcut's action (Shortcut.ParseAction) and opens the
' URL it gives, or shows why it could not.
Public Class ParseAction
    Inherits System.Web.UI.Page
    Protected WithEvents lblMsg As Global.System.Web.UI.WebControls.Label

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim URL As String = "", ErrMsg As String = ""
        If Shortcut.ParseAction(Val(Request.QueryString("Shortcut")), URL, ErrMsg) Then
            Response.Redirect(URL)
        Else
            lblMsg.Text = HttpUtility.HtmlEncode(ErrMsg)
        End If
    End Sub
End Class
