Public Class Global_asax
  Inherits HttpApplication

  Public Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
    modMain.InitModule()
  End Sub
End Class
