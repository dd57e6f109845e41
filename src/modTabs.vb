Imports System.Web
Imports System.Web.Caching

Public Module modTabs
    ''' <summary>
    ''' Tab entries expire after five minutes without being read.
    ''' </summary>
    Const CacheMins As Integer = 5

    'Security
    Public Function CheckTabAccessControl(ModulePrefix As String, TabType As String, TabKey As Integer) As Boolean
        ' Passes an empty TabParam.
        Return CheckTabAccessControl(ModulePrefix, TabType, TabKey, "")
    End Function
    Public Function CheckTabAccessControl(ModulePrefix As String, TabType As String, TabKey As Integer, TabParam As String) As Boolean
        Dim strSQL As String

        'wrapped in dealing dup ModulePrefix - Tabtype names
        strSQL = "DECLARE @CanAccess bit; EXEC dbo.spMain_CheckTabAccessControl " & SQLQuotes(Replace(ModulePrefix & ".", "..", ".") & TabType) & "," & TabKey & "," & SQLQuotes(TabParam) & "," & IGWebAppSecure.Main.GetCurrentLoginID() & ",@CanAccess OUTPUT; SELECT @CanAccess;"

        Return NZInt(ExecSQLScalar(strSQL)) <> 0
    End Function

    '------------------------------------------
    Public Function GetTabs(ByRef DT As DataTable, ModulePrefix As String, TabType As String, Optional ByRef strError As String = Nothing) As Integer
        ' Defaults to no TabParam and no disabled items.
        Return GetTabs(DT, ModulePrefix, TabType, "", False, strError)
    End Function


    ''' <summary>
    ''' Get Tabs; filters to return tabs based on Access Control, & with Tabs & Documents Access Control in Sub-Menus.
    ''' </summary>
    Public Function GetTabs(ByRef DT As DataTable, ModulePrefix As String, TabType As String, ReturnDisabledItems As Boolean, Optional ByRef strError As String = Nothing) As Integer
        Return GetTabs(DT, ModulePrefix, TabType, "", ReturnDisabledItems, strError)
    End Function

    Public Sub GetTabs_InvalidateCache(ModulePrefix As String, TabType As String)
        ' Both dependencies are cleared because GetTabData caches under "TI", while GetTabs and
        ' GetDynamicTabType cache under "TB" for the same key.
        Dim ModuleKey As String = Replace(ModulePrefix & ".", "..", ".") & TabType
        Call InvalidateCacheFileDependency("TI", ModuleKey)
        Call InvalidateCacheFileDependency("TB", ModuleKey)
    End Sub

    Public Function GetTabData(ModulePrefix As String, TabType As String, TabParam As String, AllQS As String) As String
        Dim strSearch As String = Replace(ModulePrefix & ".", "..", ".") & TabType
        Dim strCacheKey As String
        Dim strFn As String, strSQL As String, strRet As String

        ' The key holds the login, TabParam and the full query string, for example
        ' "TI|INV.Main|7|42|a=1", so each distinct request is cached separately. An empty result
        ' is cached too and is returned as a hit.
        strCacheKey = "TI|" & strSearch & "|" & IGWebAppSecure.Main.GetCurrentLoginID() & "|" & TabParam & "|" & AllQS
        If Not HttpContext.Current.Cache(strCacheKey) Is Nothing Then
            Return NZStr(HttpContext.Current.Cache(strCacheKey))
        End If

        ' The function name is built from the raw ModulePrefix and TabType, so "INV" and "Main"
        ' give fnINV_GetTabDataMain, and it passes through SanitizeField before going into the
        ' SQL.
        strFn = "[dbo]." & SanitizeField("fn" & ModulePrefix & "_GetTabData" & TabType, 50, True)
        strSQL = "SELECT " & strFn & "(" & SQLQuotes(TabParam) & "," & SQLQuotes(AllQS) & "," & IGWebAppSecure.Main.GetCurrentLoginID() & ");"
        strRet = NZStr(ExecSQLScalar(strSQL, 240, True))

        HttpContext.Current.Cache.Insert(strCacheKey, strRet, GetCacheFileDependency("TI", strSearch), Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(CacheMins))
        Return strRet
    End Function

    Public Function GetDynamicTabType(ModulePrefix As String, DynamicTabType As String, DynamicTabParam As String, TabParam As String) As String
        Dim strSearch As String = Replace(ModulePrefix & ".", "..", ".") & DynamicTabType
        Dim strCacheKey As String
        Dim strFn As String, strSQL As String, strRet As String

        ' Uses the same "TB" dependency pair that GetTabs uses and that GetTabs_InvalidateCache
        ' passes.
        strCacheKey = "TB|" & strSearch & "|" & IGWebAppSecure.Main.GetCurrentLoginID() & "|" & DynamicTabParam & "|" & TabParam
        If Not HttpContext.Current.Cache(strCacheKey) Is Nothing Then
            Return NZStr(HttpContext.Current.Cache(strCacheKey))
        End If

        ' Named the same way as in GetTabData, so prefix "INV" and type "Status" give
        ' fnINV_GetDynamicTabStatus.
        strFn = "[dbo]." & SanitizeField("fn" & ModulePrefix & "_GetDynamicTab" & DynamicTabType, 50, True)
        strSQL = "SELECT " & strFn & "(" & SQLQuotes(DynamicTabParam) & "," & SQLQuotes(TabParam) & "," & IGWebAppSecure.Main.GetCurrentLoginID() & ");"
        strRet = NZStr(ExecSQLScalar(strSQL))

        HttpContext.Current.Cache.Insert(strCacheKey, strRet, GetCacheFileDependency("TB", strSearch), Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(CacheMins))
        Return strRet
    End Function

    'Returns datatable of tabs & disabled spMain_CheckTabAccessControl access security.
    Public Function GetTabs(ByRef DT As DataTable, ModulePrefix As String, TabType As String, TabParam As String, ReturnDisabledItems As Boolean, Optional ByRef strError As String = Nothing) As Integer
        Dim strSearch As String = Replace(ModulePrefix & ".", "..", ".") & TabType
        Dim strCacheKey As String
        Dim strSQL As String
        Dim rVal As Integer
        Dim LogMsg As String

        ' ReturnDisabledItems is part of the key as "1" or "0", so the two views of the same tabs
        ' are cached separately.
        strCacheKey = "TB|" & strSearch & "|" & IGWebAppSecure.Main.GetCurrentLoginID() & "|" & TabParam & "|" & IIf(ReturnDisabledItems, "1", "0")
        ' LogMsg gathers the key and the SQL, and it is written out only when no tabs come back.
        LogMsg = "zzzz Main GetTabs ModuleKey:" & strSearch & vbCrLf & "CacheKey:" & strCacheKey
        If Not HttpContext.Current.Cache(strCacheKey) Is Nothing Then
            ' A cache hit returns the cached table itself, while an entry that is not a DataSet or
            ' holds no table falls through to the database.
            Dim DS As DataSet = TryCast(HttpContext.Current.Cache(strCacheKey), DataSet)
            If Not DS Is Nothing AndAlso DS.Tables.Count > 0 Then
                LogMsg += vbCrLf & "IN CACHE CacheKey:" & strCacheKey
                DT = DS.Tables(0)
                Return DT.Rows.Count
            End If
        End If

        strSQL = "EXEC dbo.spMain_GetTabs " & SQLQuotes(strSearch) & "," & IGWebAppSecure.Main.GetCurrentLoginID() & "," & IIf(ReturnDisabledItems, "1", "0") & "," & SQLQuotes(TabParam) & ";"
        LogMsg += vbCrLf & "zzzz Main GetTabs NOT IN CACHE CacheKey:" & strCacheKey & vbCrLf & "SQL: " & strSQL

        rVal = ExecSQLDR(strSQL, DT)
        ' Only a zero row count is logged through ModuleLog and appended to strError, and nothing
        ' is cached in that case, so the next call queries again.
        If rVal = 0 Then
            LogMsg = "You do not have sufficient permission to view any tabs::" & vbCrLf & LogMsg
            ModuleLog(LogMsg, SeverityLvl.ErrorNotify, False)
            strError &= "You do not have sufficient permission to view any tabs."
        Else
            Dim DSC As New DataSet
            ' As in the table-column module, DT is the same object that is cached, so changes the
            ' caller makes affect later cache hits.
            DSC.Tables.Add(DT)
            HttpContext.Current.Cache.Insert(strCacheKey, DSC, GetCacheFileDependency("TB", strSearch), Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(CacheMins))
        End If

        ' Returns the count from ExecSQLDR, not DT.Rows.Count.
        Return rVal
    End Function

End Module
