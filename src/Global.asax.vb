Public Class Global_asax
  Inherits HttpApplication

  Public Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
    modMain.InitModule()
    MonoFontResolver.Install()
    Routing.RouteTable.Routes.Add(New Routing.Route("Print/FetchJob/{JobID}/{file}", New JobRoute("~/Print/FetchJob.aspx")))
    Routing.RouteTable.Routes.Add(New Routing.Route("Print/FetchExtCrystalRpt/{JobID}/{file}", New JobRoute("~/Print/Download.aspx")))
  End Sub

  ' Mono: a Response.End whose thread abort the code's On Error handler caught stays pending on the pooled thread and
  ' would break a later request there; clear it when the request ends.
  Public Sub Application_EndRequest(ByVal sender As Object, ByVal e As EventArgs)
    If (Threading.Thread.CurrentThread.ThreadState And Threading.ThreadState.AbortRequested) <> 0 Then Threading.Thread.ResetAbort()
  End Sub

  ' /Print/<kind>/{JobID}/{file} (the links PrintMain builds): the page that reads the job from its query string (Job=).
  Private Class JobRoute
    Implements Routing.IRouteHandler
    Private ReadOnly Url As String
    Public Sub New(ByVal Url As String)
      Me.Url = Url
    End Sub
    Public Function GetHttpHandler(ByVal rc As Routing.RequestContext) As IHttpHandler Implements Routing.IRouteHandler.GetHttpHandler
      HttpContext.Current.RewritePath(Url, "", "Job=" & HttpUtility.UrlEncode(CStr(rc.RouteData.Values("JobID"))))
      Return Compilation.BuildManager.CreateInstanceFromVirtualPath(Url, GetType(Page))
    End Function
  End Class
End Class
