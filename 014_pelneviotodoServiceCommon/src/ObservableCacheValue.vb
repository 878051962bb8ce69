' Exposes a single cached value, identified by its key, as an observable value. The cache and key
' are fixed at construction, and fetching goes through the cache's asynchronous lookup.
Imports pelnevio.Common.Utilities

Public MustInherit Class ObservableCacheValue(Of TKey, TValue)
    Inherits ObservableValueBase(Of TValue)

    Public ReadOnly Property Key As TKey
        Get
            Return _Key
        End Get
    End Property
    Private _Key As TKey
    Private _Cache As ObservableCacheBase(Of TKey, TValue)
    Public Sub New(cache As ObservableCacheBase(Of TKey, TValue), key As TKey)
        MyBase.New(True)
        _Cache = cache
        _Key = key
    End Sub
    Public Sub New(initialValue As TValue, cache As ObservableCacheBase(Of TKey, TValue), key As TKey)
        MyBase.New(True, initialValue)
        _Cache = cache
        _Key = key
    End Sub

    Dim init As TValue

    Protected Property CacheResult As ObservableCacheBase(Of TKey, TValue).CacheEntry

    Protected Overrides Async Function _GetValueAsync() As Task(Of Result(Of TValue))
        ' The returned cache entry is kept in CacheResult, so subclasses can reach the entry as
        ' well as its value.
        CacheResult = Await _Cache.GetValueAsync(Key)
        Return Result(Of TValue).FromValue(CacheResult.GetValue)
    End Function

End Class
