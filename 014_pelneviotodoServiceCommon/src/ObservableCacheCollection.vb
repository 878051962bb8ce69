' Holds one observable entry per key, and every entry reads its value through the single shared
' cache. A subclass must assign _Cache before adding keys, because each entry keeps the cache
' reference it was built with.
Imports System.Collections.ObjectModel
Imports pelnevio.Common.Utilities

Public MustInherit Class ObservableCacheCollection(Of TKey, TValue)

    Inherits ObservableCollection(Of CollectionEntry)

    Public MustInherit Class CollectionCache
        Inherits ObservableCacheBase(Of TKey, TValue)
        Protected Sub New(storeValues As Boolean)
            MyBase.New(storeValues)
        End Sub
    End Class

    Public Class CollectionEntry
        Inherits ObservableCacheValue(Of TKey, TValue)
        Public Sub New(cache As ObservableCacheBase(Of TKey, TValue), key As TKey)
            MyBase.New(cache, key)
        End Sub
    End Class

    Protected _Cache As CollectionCache
    ''' <summary>
    ''' Duplicate keys are not filtered; each key adds a separate entry.
    ''' </summary>
    Public Sub AddFromKeys(keys As IEnumerable(Of TKey))
        For Each Key In keys
            AddFromKey(Key)
        Next
    End Sub
    Public Sub AddFromKey(key As TKey)
        MyBase.Add(New CollectionEntry(_Cache, key))
    End Sub

End Class
