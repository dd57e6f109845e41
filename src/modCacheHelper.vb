Imports System.IO

''' <summary>
''' Cache dependencies by category and key: one file per category/key in the application's temporary folder (shared by
''' every worker that watches it) plus a cache entry that drops at once when this process invalidates it.
''' </summary>
Public Module modCacheHelper

  Private Function DepFile(ByVal Category As String, ByVal Key As String) As String
    Dim Dir As String = Path.Combine(HttpRuntime.CodegenDir, "CacheDep", Regex.Replace(NZStr(Category), "[^\w\.\-]", "_"))
    Directory.CreateDirectory(Dir)
    Return Path.Combine(Dir, Regex.Replace(NZStr(Key), "[^\w\.\-]", "_") & ".dep")
  End Function

  Public Function GetCacheFileDependency(ByVal Category As String, ByVal Key As String) As CacheDependency
    Dim F As String = DepFile(Category, Key), CKey As String = "CacheDep|" & Category & "|" & Key
    If Not File.Exists(F) Then File.WriteAllText(F, Now.Ticks.ToString())
    If HttpRuntime.Cache(CKey) Is Nothing Then HttpRuntime.Cache.Insert(CKey, F, New CacheDependency(F))
    Return New CacheDependency({F}, {CKey})
  End Function

  Public Sub InvalidateCacheFileDependency(ByVal Category As String, ByVal Key As String)
    HttpRuntime.Cache.Remove("CacheDep|" & Category & "|" & Key)
    File.WriteAllText(DepFile(Category, Key), Now.Ticks.ToString())
  End Sub

  Public Sub InvalidateAllCacheFileDependencies()
    For Each e As DictionaryEntry In HttpRuntime.Cache
      If CStr(e.Key).StartsWith("CacheDep|") Then HttpRuntime.Cache.Remove(CStr(e.Key))
    Next
    Dim Dir As String = Path.Combine(HttpRuntime.CodegenDir, "CacheDep")
    If Directory.Exists(Dir) Then
      For Each F As String In Directory.GetFiles(Dir, "*.dep", SearchOption.AllDirectories) : File.WriteAllText(F, Now.Ticks.ToString()) : Next
    End If
  End Sub

End Module
