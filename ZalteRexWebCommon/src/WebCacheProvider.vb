''' <summary>
''' Stores objects in the ASP.NET application cache with no expiration and AboveNormal priority, and
''' keeps the keys it added in a VB Collection. AddItem uses that collection to detect a repeated
''' key. GetItem and AddItem do nothing without a current HttpContext, and CleanupCachedItems
''' empties the whole cache.
''' </summary>
Public Class WebCacheProvider
    Implements ICacheProvider

    Private _keyColl As Collection

    Public Sub New()
        _keyColl = New Collection
    End Sub

#Region " ICacheProvider Members "

    Public Function GetItem(ByVal key As String) As Object Implements ICacheProvider.GetItem
        If Not System.Web.HttpContext.Current Is Nothing Then
            Return System.Web.HttpContext.Current.Cache.Get(key)
        End If
        Return Nothing
    End Function

    Public Sub AddItem(ByVal key As String, ByVal cacheObject As Object) Implements ICacheProvider.AddItem
        If Not System.Web.HttpContext.Current Is Nothing Then
            Try
                ' Collection.Add throws ArgumentException for a key it already holds; the catch
                ' then removes the entry from both stores and adds it again, so repeating a key
                ' replaces its value.
                _keyColl.Add(key, key, Nothing, Nothing)
                System.Web.HttpContext.Current.Cache.Add(key, cacheObject, Nothing, Date.MaxValue, TimeSpan.Zero, System.Web.Caching.CacheItemPriority.AboveNormal, Nothing)
            Catch ex As ArgumentException
                _keyColl.Remove(key)
                System.Web.HttpContext.Current.Cache.Remove(key)
                _keyColl.Add(key, key, Nothing, Nothing)
                System.Web.HttpContext.Current.Cache.Add(key, cacheObject, Nothing, Date.MaxValue, TimeSpan.Zero, System.Web.Caching.CacheItemPriority.AboveNormal, Nothing)
            End Try
        End If
    End Sub

    Public Sub InvalidateItem(ByVal key As String) Implements ICacheProvider.InvalidateItem
        ' Collection.Remove throws for a key not present, and this method needs a current
        ' HttpContext.
        _keyColl.Remove(key)
        System.Web.HttpContext.Current.Cache.Remove(key)
    End Sub

    Public Sub CleanupCachedItems() Implements ICacheProvider.CleanupCachedItems
        Dim entry As DictionaryEntry
        Dim cacheEnum As IEnumerator = System.Web.HttpContext.Current.Cache.GetEnumerator()

        While cacheEnum.MoveNext()
            entry = CType(cacheEnum.Current, DictionaryEntry)
            ' Removes every cache entry, including ones not added through this provider.
            System.Web.HttpContext.Current.Cache.Remove(CType(entry.Key, String))
        End While
        _keyColl = Nothing
        _keyColl = New Collection
    End Sub

#End Region
End Class
