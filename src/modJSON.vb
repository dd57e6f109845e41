Imports System.Data.SqlClient
Imports System.Dynamic
Imports System.Globalization
Imports System.Web.Script.Serialization

''' <summary>
''' Web-part requests and JSON replies: the request's parameters as one dynamic object, the web part's settings
''' (tblSecWebParts) applied to it, and the reply {RetVal, RetMsg, RetData} (RetData: a value or the reply object's members).
''' </summary>
Public Module modJSON

  Public Enum ResultCodes As Integer
    Success = 0
    Custom = 1
    Error_QueryExecFailed = 10003
    Error_QueryFormatInvalid = 10004
    Error_QueryProcessingFailed = 10005
    Error_NoUpdate = 10006
    Error_InvalidAction = 10007
    ErrMissingData = 10010
    ErrInvalidData = 10011
    ErrAccessDenied = 10012
    Error_NoAccess = 10012
    ErrNotFound = 10013
    ErrNoRecords = 10014
    Error_QueryNoResults = 10014
    ErrOther = 10015
    InternalErr = 10020
    AjaxError = 10020
  End Enum

  ''' <summary>A DataTable as JSON: Name, Cols and Rows (objects by column name); the flags HTML-encode text values / column names.</summary>
  Public Class JSONRetTbl
    Public Name As String = ""
    Public Cols As String() = {}
    Public Rows As New List(Of Dictionary(Of String, Object))

    Public Sub New(ByVal DT As DataTable, Optional ByVal SafeCharCheckData As Boolean = False, Optional ByVal SafeCharCheckCols As Boolean = False)
      If DT Is Nothing Then Return
      Name = DT.TableName
      Cols = (From c As DataColumn In DT.Columns Select If(SafeCharCheckCols, HttpUtility.HtmlEncode(c.ColumnName), c.ColumnName)).ToArray()
      For Each r As DataRow In DT.Rows
        Dim d As New Dictionary(Of String, Object)
        For i As Integer = 0 To Cols.Length - 1
          Dim v As Object = JSONPlain(r(i))
          d(Cols(i)) = If(SafeCharCheckData AndAlso TypeOf v Is String, HttpUtility.HtmlEncode(v), v)
        Next
        Rows.Add(d)
      Next
    End Sub
  End Class

  ' Values the serializer writes plainly: dynamic objects and dictionaries as objects, lists as arrays, DBNull as null, dates as ISO text.
  Friend Function JSONPlain(ByVal v As Object) As Object
    If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
    If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
    If TypeOf v Is Guid Then Return v.ToString()
    If TypeOf v Is String OrElse TypeOf v Is JSONRetTbl Then Return v
    If TypeOf v Is IDictionary(Of String, Object) Then Return CType(v, IDictionary(Of String, Object)).ToDictionary(Function(kv) kv.Key, Function(kv) JSONPlain(kv.Value))
    If TypeOf v Is IDictionary Then Return CType(v, IDictionary).Keys.Cast(Of Object).ToDictionary(Function(k) CStr(k), Function(k) JSONPlain(CType(v, IDictionary)(k)))
    If TypeOf v Is IEnumerable Then Return CType(v, IEnumerable).Cast(Of Object).Select(Function(x) JSONPlain(x)).ToList()
    Return v
  End Function

  ' JSON text to the dynamic form: objects become ExpandoObjects, arrays Object().
  Private Function ToDynamic(ByVal v As Object) As Object
    If TypeOf v Is IDictionary(Of String, Object) Then
      Dim e As IDictionary(Of String, Object) = New ExpandoObject
      For Each kv In CType(v, IDictionary(Of String, Object)) : e(kv.Key) = ToDynamic(kv.Value) : Next
      Return e
    End If
    If TypeOf v Is Object() Then Return CType(v, Object()).Select(Function(x) ToDynamic(x)).ToArray()
    Return v
  End Function

  ' The value of a member of a dynamic object (a dictionary of members); IgnoreCase: the name in any case.
  Friend Function TryGetMember(ByVal Data As Object, ByVal Name As String, ByRef Value As Object, Optional ByVal IgnoreCase As Boolean = False) As Boolean
    Dim d = TryCast(Data, IDictionary(Of String, Object))
    If d Is Nothing OrElse Name Is Nothing Then Return False
    If d.TryGetValue(Name, Value) Then Return True
    If Not IgnoreCase Then Return False
    For Each kv In d
      If String.Equals(kv.Key, Name, StringComparison.OrdinalIgnoreCase) Then Value = kv.Value : Return True
    Next
    Return False
  End Function

  Public Function GetProperty(ByVal Data As Object, ByVal Name As String, Optional ByVal IgnoreCase As Boolean = False) As String
    Dim v As Object = Nothing
    Return If(TryGetMember(Data, Name, v, IgnoreCase), NZStr(v, ""), "")
  End Function

  Public Function GetProperty(ByVal Data As Object, ByVal Name As String, ByRef Value As String, Optional ByVal IgnoreCase As Boolean = False) As Boolean
    Dim v As Object = Nothing
    If Not TryGetMember(Data, Name, v, IgnoreCase) Then Return False
    Value = NZStr(v, "")
    Return True
  End Function

  Public Function HasProperty(ByVal Data As Object, ByVal Name As String) As Boolean
    Return TryGetMember(Data, Name, Nothing)
  End Function

  Public Sub SendJSON(ByVal RetCode As Integer, ByVal RetMsg As String, ByVal RetData As Object, Optional ByVal ClearResponse As Boolean = False, Optional ByVal EndResponse As Boolean = True)
    WriteJSON(New Dictionary(Of String, Object) From {{"RetVal", RetCode}, {"RetMsg", RetMsg}, {"RetData", RetData}}, ClearResponse, EndResponse)
  End Sub

  Public Sub SendJSON_Dynamic(ByVal RetCode As Integer, ByVal RetMsg As String, ByVal RetObj As Object, Optional ByVal ClearResponse As Boolean = False, Optional ByVal EndResponse As Boolean = True)
    SendJSON(RetCode, RetMsg, RetObj, ClearResponse, EndResponse)
  End Sub

  ' Writes the reply; a successful one is kept for the web part's cache time. Ending flushes and completes the request without aborting the thread.
  Private Sub WriteJSON(ByVal d As Dictionary(Of String, Object), ByVal ClearResponse As Boolean, ByVal EndResponse As Boolean)
    Dim ctx As HttpContext = HttpContext.Current
    Dim Text As String = New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}.Serialize(JSONPlain(d))
    Dim CacheKey As String = ctx.Items("WebPartCacheKey")
    If CacheKey IsNot Nothing AndAlso CInt(d("RetVal")) = ResultCodes.Success Then
      ctx.Cache.Insert(CacheKey, Text, Nothing, Now.AddSeconds(CInt(ctx.Items("WebPartCacheS"))), Cache.NoSlidingExpiration)
    End If
    ctx.Items.Remove("WebPartCacheKey")
    WriteReply(ctx, Text, ClearResponse, EndResponse)
  End Sub

  Private Sub WriteReply(ByVal ctx As HttpContext, ByVal Text As String, ByVal ClearResponse As Boolean, ByVal EndResponse As Boolean)
    With ctx.Response
      If ClearResponse Then .ClearContent()
      .ContentType = "application/json"
      .ContentEncoding = Encoding.UTF8
      .Write(Text)
      If EndResponse Then
        .Flush()
        .SuppressContent = True
        ctx.ApplicationInstance.CompleteRequest()
      End If
    End With
  End Sub

  Private Function Refuse(ByVal Code As ResultCodes, ByVal Msg As String) As Boolean
    ModuleLog("PreprocessWebPart refused " & HttpContext.Current.Request.RawUrl & ": " & Msg, modLogging.SeverityLvl.ErrorLogOnly)
    SendJSON(Code, Msg, "", True, True)
    Return False
  End Function

  ''' <summary>
  ''' Gathers the request's query string, form fields and JSON (a JSON body or a posted "data" field) into Data. RequireLogin:
  ''' refuse without a signed-in login. Unless SkipWebPart, a WebPartID parameter applies that web part of tblSecWebParts:
  ''' its handler, secret key, security groups, allowed external domains, logging and cached replies; its handler URL's
  ''' query replaces the request's and the client's own query goes to Context.Items("WebPartQS").
  ''' False: the request has been answered (refused or from the cache).
  ''' </summary>
  Public Function PreprocessWebPart(ByVal context As HttpContext, ByRef Data As Object, ByVal RequireLogin As Boolean, ByVal SkipWebPart As Boolean, Optional ByVal LogRequest As Boolean = False) As Boolean
    Dim Req As HttpRequest = context.Request
    Dim d As IDictionary(Of String, Object) = New ExpandoObject
    context.Items("WebPartQS") = ""
    For Each Src As NameValueCollection In {Req.QueryString, Req.Form}
      For Each k As String In Src.AllKeys
        If k IsNot Nothing AndAlso k <> "data" Then d(k) = Src(k)
      Next
    Next
    Dim Body As String = Req.Form("data")
    If Len(Body) = 0 AndAlso InStr(Req.ContentType, "json", CompareMethod.Text) > 0 Then
      Body = New IO.StreamReader(Req.InputStream, Encoding.UTF8).ReadToEnd()
      Req.InputStream.Position = 0
    End If
    If Len(Trim(Body)) > 0 Then
      Try
        For Each kv In CType(ToDynamic(New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}.DeserializeObject(Body)), IDictionary(Of String, Object))
          d(kv.Key) = kv.Value
        Next
      Catch ex As Exception
        Return Refuse(ResultCodes.ErrInvalidData, "Invalid JSON data.")
      End Try
    End If
    If RequireLogin AndAlso IGWebAppSecure.Main.GetCurrentLoginID() <= 0 Then Return Refuse(ResultCodes.ErrAccessDenied, "Please sign in.")

    Dim WP As DataRow = Nothing, WebPartID As String = GetProperty(d, "WebPartID", True)
    If Not SkipWebPart AndAlso Len(WebPartID) > 0 Then
      Dim DT As New DataTable
      Using cn As New SqlConnection(ConnStr), da As New SqlDataAdapter("SELECT HandlerURL, AllowedExternalDomains, ReqSecretKey, CacheDurationS, CacheOnParams, LogType, dbo.fnSec_GetWebPartSecGroups(WebPartID) AS SecGroupNames FROM tblSecWebParts WHERE WebPartID=@id", cn)
        da.SelectCommand.Parameters.AddWithValue("@id", WebPartID)
        da.Fill(DT)
      End Using
      If DT.Rows.Count = 0 Then Return Refuse(ResultCodes.ErrNotFound, "Web part " & WebPartID & " not found.")
      WP = DT.Rows(0)
    End If

    ' A page of another site may call only a web part that names its domain.
    Dim Origin As String = If(Req.Headers("Origin"), If(Req.UrlReferrer Is Nothing, "", Req.UrlReferrer.GetLeftPart(UriPartial.Authority)))
    Dim OriginHost As String = If(Uri.IsWellFormedUriString(Origin, UriKind.Absolute), New Uri(Origin).Host, "")
    If Len(OriginHost) > 0 AndAlso StrComp(OriginHost, Req.Url.Host, CompareMethod.Text) <> 0 Then
      If WP Is Nothing OrElse Not Split(NZStr(WP("AllowedExternalDomains")), "|").Any(Function(x) StrComp(Trim(x), OriginHost, CompareMethod.Text) = 0) Then
        Return Refuse(ResultCodes.ErrAccessDenied, "Requests from " & OriginHost & " are not allowed.")
      End If
      context.Response.AppendHeader("Access-Control-Allow-Origin", Origin)
      context.Response.AppendHeader("Access-Control-Allow-Credentials", "true")
    End If

    If WP IsNot Nothing Then
      Dim HandlerURL As String = NZStr(WP("HandlerURL")), q As Integer = InStr(HandlerURL, "?")
      Dim HandlerPath As String = If(q > 0, Left(HandlerURL, q - 1), HandlerURL)
      If StrComp(HandlerPath, Mid(Req.AppRelativeCurrentExecutionFilePath, 2), CompareMethod.Text) <> 0 Then Return Refuse(ResultCodes.ErrAccessDenied, "Web part " & WebPartID & " is not for this handler.")
      If Len(NZStr(WP("ReqSecretKey"))) > 0 AndAlso GetProperty(d, "SecretKey", True) <> NZStr(WP("ReqSecretKey")) Then Return Refuse(ResultCodes.ErrAccessDenied, "Invalid secret key.")
      Dim Groups As String() = Split(NZStr(WP("SecGroupNames")), "|").Where(Function(x) Len(x) > 0).ToArray()
      If Groups.Length > 0 AndAlso Not Groups.Any(Function(g) IGWebAppSecure.Main.IsUserInGroup(IGWebAppSecure.Main.GetCurrentLoginID(), g)) Then Return Refuse(ResultCodes.ErrAccessDenied, "No access to web part " & WebPartID & ".")

      ' The web part's own parameters win over the client's.
      Dim Client As NameValueCollection = HttpUtility.ParseQueryString(Req.Url.Query), Part As NameValueCollection = HttpUtility.ParseQueryString(If(q > 0, Mid(HandlerURL, q + 1), ""))
      Client.Remove("WebPartID") : Client.Remove("SecretKey")
      If Client.Count > 0 Then context.Items("WebPartQS") = "?" & Client.ToString()
      For Each k As String In Part.AllKeys : Client(k) = Part(k) : d(k) = Part(k) : Next
      context.Items("WebPartParams") = Part
      context.RewritePath(Req.FilePath, Req.PathInfo, Client.ToString())
      LogRequest = LogRequest OrElse (Len(NZStr(WP("LogType"))) > 0 AndAlso NZStr(WP("LogType")) <> "0")

      If NZInt(WP("CacheDurationS")) > 0 Then
        Dim Key As String = "WebPart|" & WebPartID & "|" & TokensAsText(NZStr(WP("CacheOnParams")), d)
        If TypeOf context.Cache(Key) Is String Then
          WriteReply(context, context.Cache(Key), True, True)
          Return False
        End If
        context.Items("WebPartCacheKey") = Key
        context.Items("WebPartCacheS") = NZInt(WP("CacheDurationS"))
      End If
    End If
    If LogRequest Then modLogging.Log("WebPart", WebPartID & ": " & Req.HttpMethod & " " & Req.RawUrl, modLogging.SeverityLvl.InfoOnly)
    Data = d
    Return True
  End Function

  ''' <summary>A parameter of the web part that PreprocessWebPart applied, "" without one: the query a handler runs, the table it
  ''' reads, the address it fetches or the HTML it sends is the web part's (tblSecWebParts), never the client's.</summary>
  Public Function WebPartParam(ByVal context As HttpContext, ByVal Name As String) As String
    Return NZStr(TryCast(context.Items("WebPartParams"), NameValueCollection)?(Name), "")
  End Function

End Module
