Partial Public Class Redirect1
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim RGUID As String = NZStr(Request.QueryString("RGUID"))
        Dim strForcingURL As String = ""

        If Len(RGUID) > 0 Then
            ' The batch returns one value: the redirect URL from the stored procedure for this
            ' RGUID and login, or "ERR:" plus its error message when no URL came back.
            Dim sSQL As String = "DECLARE @RedirectURL nvarchar(max), @ErrMsg nvarchar(max); EXEC dbo.spMain_Redirect_GetURL " & SQLQuotes(RGUID) & ", " & IGWebAppSecure.Main.GetCurrentLoginID() & ", @RedirectURL OUTPUT, @ErrMsg OUTPUT; IF LEN(@RedirectURL)>0 BEGIN SELECT @RedirectURL AS RetVal; END ELSE BEGIN SELECT N'ERR:'+ISNULL(@ErrMsg,N'') AS RetVal END"
            strForcingURL = NZStr(ExecSQLScalar(sSQL))
        End If

        If Len(strForcingURL) > 0 Then
            ' The "ERR:" prefix set by the batch marks a failure message, which is shown as it is.
            If Left(strForcingURL, 4) <> "ERR:" Then
                lblMsg.Text = "Redirecting to " & strForcingURL
                Response.Redirect(strForcingURL)
            Else
                lblMsg.Text = strForcingURL
            End If
        Else
            ' Reached when the query string has no RGUID or the batch returns nothing.
            lblMsg.Text = "Error redirecting RGUID:" & RGUID
        End If
    End Sub

End Class
