Imports System.Web
Imports System.Web.Caching

Public Module modMainTblCols
    ''' <summary>
    ''' Sliding expiration for every cache entry in this module, so an entry left unread for 360
    ''' minutes (six hours) is dropped.
    ''' </summary>
    Const CacheMins As Integer = 360

    Public Function CheckModuleTableColAccess(ModuleKey As String, ColKey As Integer, Permission As Integer) As Boolean
        Dim sSQL As String

        ' The permission check runs in the database function for the current login, and any
        ' nonzero scalar counts as granted.
        sSQL = "SELECT dbo.fnMain_CheckModuleTableColAccessControl(" & SQLQuotes(ModuleKey) & "," & ColKey & "," & SQLQuotes(Permission, DBType.DBNumeric) & "," & IGWebAppSecure.Main.GetCurrentLoginID() & ")"
        Return NZInt(ExecSQLScalar(sSQL)) <> 0
    End Function
    '------------------------------------------------
    'Get Module Table Definitions
    Public Sub GetModuleTableColsAndNames_InvalidateCache(ModuleKey As String)
        'clear cache
        Call InvalidateCacheFileDependency("TBL", ModuleKey)
    End Sub

    Public Function GetModuleTableColsAndNames(ModuleKey As String, IncludeDisabledDBColNames As Boolean, ByRef DT As DataTable,
                                     ByRef DbColNames As String, ByRef RetMsg As String) As Integer

        Dim res As Integer
        Dim CreatedBy As Integer = IGWebAppSecure.Main.GetCurrentLoginID()
        ' Both cache keys carry the disabled-columns flag and the login ID. For example, module
        ' "INV", flag False and login 7 give "INV-D7" and "Col-INV-D7", so each user and mode is
        ' cached separately.
        Dim strCacheKey As String = ModuleKey & IIf(IncludeDisabledDBColNames, "-A", "-D") & CreatedBy
        Dim strCacheKey2 As String = "Col-" & ModuleKey & IIf(IncludeDisabledDBColNames, "-A", "-D") & CreatedBy
        Dim CachedDS As Object = HttpContext.Current.Cache(strCacheKey), CachedNames As Object = HttpContext.Current.Cache(strCacheKey2)

        ' The table and the name list are cached as separate entries, and if either one is missing
        ' both are rebuilt from the database.
        If CachedDS Is Nothing Or CachedNames Is Nothing Then
            Dim sSQL As String = "EXEC dbo.spMain_GetModuleTableCols " & SQLQuotes(ModuleKey) & "," & CreatedBy & "," & IIf(IncludeDisabledDBColNames, "1", "0") & ";"

            res = ExecSQLDR(sSQL, DT)
            ' On zero or fewer rows the message is appended to RetMsg, nothing is cached, and DT
            ' is left as ExecSQLDR set it.
            If res <= 0 Then
                RetMsg &= "You do not have sufficient permission to view any table columns."
            Else
                'dbcolnames
                Dim DBColName As String
                ' DbColNames is appended to, so it is expected to arrive empty, and rows with an
                ' empty DBColName are skipped. For example, "A", "" and "B" build ",A,B", and the
                ' leading comma is then cut to give "A,B".
                For Each DR As DataRow In DT.Rows
                    DBColName = DR.Item("DBColName")
                    If Len(DBColName) > 0 Then
                        DbColNames &= "," & DBColName
                    End If
                Next
                DbColNames = Mid(DbColNames, 2)
                ' The Disabled column is removed before caching, so the table that is cached and
                ' returned does not carry it.
                DT.Columns.Remove("Disabled")
                DT.AcceptChanges()

                Dim DS As New DataSet
                ' DT itself goes into the cached DataSet, so the caller's table and the cached one
                ' are the same object, and later edits to DT change what other requests read.
                DS.Tables.Add(DT)
                ' Both entries use the "TBL" and ModuleKey dependency pair, the same pair that
                ' GetModuleTableColsAndNames_InvalidateCache passes.
                HttpContext.Current.Cache.Insert(strCacheKey, DS, GetCacheFileDependency("TBL", ModuleKey), Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(CacheMins))
                HttpContext.Current.Cache.Insert(strCacheKey2, DbColNames, GetCacheFileDependency("TBL", ModuleKey), Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(CacheMins))
            End If
        Else
            ' If the cached item is not a DataSet holding a table, DT keeps whatever the caller
            ' passed in.
            Dim DS As DataSet = TryCast(CachedDS, DataSet)
            DbColNames = CType(CachedNames, String)
            If Not DS Is Nothing AndAlso DS.Tables.Count > 0 Then
                DT = DS.Tables(0)
            End If
        End If

        ' On a cache hit this is the row count of the shared cached table.
        If Not DT Is Nothing Then Return DT.Rows.Count
        Return 0
    End Function

    Public Function GetModuleFieldUpdateDBType(ModuleKey As String, FieldName As String) As String
        Dim sSQL As String

        ' Reads the stored column type directly, with no login check and no caching, and uses ""
        ' as the fallback result.
        sSQL = "SELECT TOP 1 DBColType FROM tblMainTableCols WHERE Module=" & SQLQuotes(ModuleKey) & " AND DBColName=" & SQLQuotes(FieldName)
        Return NZStr(ExecSQLScalar(sSQL), "")
    End Function

    '--------------------------------------
    ' SlickGrid

    Public Sub GetModuleSlickGridColsAndNames_InvalidateCache(ModuleKey As String)
        'clear cache
        Call InvalidateCacheFileDependency("SG", ModuleKey)
    End Sub

    Public Function CheckModuleSlickGridColAccess(ModuleKey As String, ColKey As Integer, Permission As Integer) As Boolean
        Dim sSQL As String

        sSQL = "SELECT dbo.fnMain_CheckModuleSlickGridColAccessControl(" & SQLQuotes(ModuleKey) & "," & ColKey & "," & SQLQuotes(Permission, DBType.DBNumeric) & "," & IGWebAppSecure.Main.GetCurrentLoginID() & ")"
        Return NZInt(ExecSQLScalar(sSQL)) <> 0
    End Function
    Public Function CheckModuleSlickGridColAccess_DBColName(ModuleKey As String, ColKey As Integer, Permission As Integer) As String
        Dim sSQL As String

        ' Returns the database function's text result for this column and permission rather than a
        ' yes/no answer.
        sSQL = "SELECT dbo.fnMain_CheckModuleSlickGridColAC_DBColName(" & SQLQuotes(ModuleKey) & "," & ColKey & "," & SQLQuotes(Permission, DBType.DBNumeric) & "," & IGWebAppSecure.Main.GetCurrentLoginID() & ")"
        Return NZStr(ExecSQLScalar(sSQL))
    End Function

    Public Function GetModuleSlickGridColNames(ModuleKey As String, ByRef RetMsg As String) As String
        Dim DbColNames As String
        Dim CreatedBy As Integer = IGWebAppSecure.Main.GetCurrentLoginID()

        DbColNames = ""
        ' Only the name list is looked up under this key. When the key is absent, the full loader
        ' runs and, on success, fills DbColNames through its ByRef argument; Nothing is passed for
        ' the DataSet.
        If HttpContext.Current.Cache(ModuleKey & "DBCNSG" & CreatedBy) Is Nothing Then
            GetModuleSlickGridColsAndNames(ModuleKey, Nothing, DbColNames, RetMsg)
        Else
            DbColNames = CType(HttpContext.Current.Cache(ModuleKey & "DBCNSG" & CreatedBy), String)
        End If
        Return DbColNames
    End Function

    'only returns Field Cols not tableiern field edit/view widths etc
    Public Function GetModuleSlickGridColsAndNames(ModuleKey As String, ByRef DS As DataSet, ByRef DbColNames As String,
                                       ByRef RetMsg As String) As Integer
        ' DS is cleared first, so a DataSet passed in by the caller is never reused or returned.
        DS = Nothing

        Dim CreatedBy As Integer = IGWebAppSecure.Main.GetCurrentLoginID()
        Dim strCacheKey As String = ModuleKey & "-" & CreatedBy
        Dim strCacheKey2 As String = "Col-" & ModuleKey & "-" & CreatedBy
        Dim CachedDS As Object = HttpContext.Current.Cache(strCacheKey), CachedNames As Object = HttpContext.Current.Cache(strCacheKey2)

        ' Unlike the table-column version, these keys have no disabled flag, and the procedure is
        ' always called with 0 as its last argument.
        If CachedDS Is Nothing OrElse CachedNames Is Nothing Then
            Dim sSQL As String = "EXEC dbo.spMain_GetModuleSlickGridCols " & SQLQuotes(ModuleKey) & "," & CreatedBy & ",0;"
            If ExecSQLDR(sSQL, DS) <= 0 Then
                RetMsg &= "You do not have sufficient permission to view any slickgrid table columns."
            Else
                'dbcolnames
                Dim DBColName As String

                ' The first result set is named so that the row count at the end can still find it
                ' after the extra tables are renamed and table 1 is removed.
                DS.Tables(0).TableName = "SlickGridCols"

                For Each DR As DataRow In DS.Tables(0).Rows
                    DBColName = DR.Item("DBColName")
                    If Len(DBColName) > 0 Then
                        DbColNames &= "," & DBColName
                    End If
                Next
                DbColNames = Mid(DbColNames, 2)
                DS.Tables(0).Columns.Remove("Disabled")
                DS.Tables(0).AcceptChanges()

                'name the extra tables from the rows of table 1, then drop table 1
                If DS.Tables.Count > 2 Then
                    Dim i As Integer
                    ' Table 1 lists names for the tables that follow it: table 2 takes row 0's
                    ' first value, table 3 takes row 1's, and so on. For example, five tables use
                    ' rows 0 to 2.
                    For i = 2 To DS.Tables.Count - 1
                        DS.Tables(i).TableName = DS.Tables(1).AsEnumerable().ElementAtOrDefault(i - 2).Item(0)
                    Next
                End If
                ' Once the names are applied the lookup table is removed, so the cached DataSet
                ' holds SlickGridCols followed by the named extra tables.
                If DS.Tables.Count >= 2 Then DS.Tables.RemoveAt(1)

                ' Cached under the "SG" dependency pair, the same pair that
                ' GetModuleSlickGridColsAndNames_InvalidateCache passes for this ModuleKey.
                HttpContext.Current.Cache.Insert(strCacheKey, DS, GetCacheFileDependency("SG", ModuleKey), Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(CacheMins))
                HttpContext.Current.Cache.Insert(strCacheKey2, DbColNames, GetCacheFileDependency("SG", ModuleKey), Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(CacheMins))
            End If
        Else
            DS = TryCast(CachedDS, DataSet)
            DbColNames = CType(CachedNames, String)
        End If

        ' The count covers only the SlickGridCols table, not the extra tables.
        If Not DS Is Nothing AndAlso DS.Tables.Contains("SlickGridCols") Then Return DS.Tables("SlickGridCols").Rows.Count
        Return 0
    End Function

    Public Function GetModuleSlickGridFieldDBType(ModuleKey As String, FieldName As String) As String
        Dim sSQL As String

        sSQL = "SELECT TOP 1 DBColType FROM tblMainSlickGridCols WHERE Module=" & SQLQuotes(ModuleKey) & " AND DBColName=" & SQLQuotes(FieldName)
        Return NZStr(ExecSQLScalar(sSQL), "")
    End Function

    'copy form modNavigationColDefs
    Private Function ParseDBColName(DBColName As String) As String
        'Table.Col AS XXX - return Col
        Dim iPos As Integer

        ' The search runs from the right and ignores case. For example, "t.[Name] as [Nm]" keeps
        ' "[Nm]"; no dot remains, and the brackets are then dropped to give "Nm".
        iPos = InStrRev(DBColName, " AS ", , CompareMethod.Text)
        If iPos > 0 Then
            'remove as xxx
            DBColName = Mid(DBColName, iPos + 4)
        End If
        ' A dotted name such as "dbo.tbl.[Col]" keeps only the part after the last dot, "[Col]",
        ' before the brackets are removed.
        iPos = InStrRev(DBColName, ".")
        If iPos > 0 Then
            'remove table name
            DBColName = Mid(DBColName, iPos + 1)
        End If
        Return Replace(Replace(DBColName, "[", ""), "]", "")
    End Function

End Module
