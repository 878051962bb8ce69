' Caches values per key behind lazily evaluated cache items. Each item holds a factory delegate,
' runs it on the first Value read and keeps the result until Purge. Items come either from a
' caller-supplied factory or from reflection, which constructs the requested type with the key as
' its only constructor argument. The purge-policy enum lives in a non-generic base so that other
' code can name it without type arguments.
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Collections

Namespace ViewModel
Public Class FactoryCache(Of TKey, TValue)
    Inherits FactoryCacheBase

    Private _Cache As IDictionary(Of TKey, CacheItemBase)

    Public Sub New()
        _Cache = New Dictionary(Of TKey, CacheItemBase)
    End Sub

    Public Sub New(cache As IDictionary(Of TKey, CacheItemBase))
        _Cache = cache
    End Sub


    Public Function GetItem(Of T As TValue)(key As TKey) As T
        ' The first call for a key decides what is cached. Later calls for that key return the
        ' same value, cast to the requested T.
        If Not _Cache.ContainsKey(key) Then
            Try
                _Cache(key) = New ReflectiveCacheItem(Of T)(key)
            Catch ex As Exception
                Throw New KeyNotFoundException($"Could not make ReflectiveCacheItem for {key.ToString}", ex)
            End Try
        End If
        Return CType(_Cache(key).Value, T)
    End Function

    Public Function GetItem(key As TKey, factory As ItemFactoryDelegate) As TValue
        If Not _Cache.ContainsKey(key) Then
            Try
                _Cache(key) = New CacheItemBase(factory)
            Catch ex As Exception
                Throw New KeyNotFoundException($"Could not make CacheItem for {key.ToString}", ex)
            End Try
        End If
        Return _Cache(key).Value
    End Function

    Public Class ReflectiveCacheItem(Of TCreator As TValue)
        Inherits CacheItemBase

        Public Sub New(key As TKey)
            ' Activator runs only when the factory is invoked, so a missing constructor surfaces
            ' on the first Value read rather than inside GetItem's try block.
            MyBase.New(Function() CType(Activator.CreateInstance(GetType(TCreator), key), TCreator))
        End Sub

    End Class

    Public Class CacheItemBase

        Private _CurrentValue As TValue

        Public Sub New(itemFactory As ItemFactoryDelegate)
            Factory = itemFactory
        End Sub
        Public Factory As ItemFactoryDelegate

        Public Overloads ReadOnly Property Value As TValue
            Get
                If Not _IsCached Then
                    _CurrentValue = Factory.Invoke
                    _IsCached = True
                End If
                Return _CurrentValue
            End Get
        End Property

        Public ReadOnly Property IsCached As Boolean
            Get
                Return _IsCached
            End Get
        End Property

        Public Sub Purge()
            ' Only clears the flag. The old value stays held until the next read replaces it with
            ' a fresh factory call.
            _IsCached = False
        End Sub

        Private _IsCached As Boolean = False

    End Class

    Public Delegate Function ItemFactoryDelegate() As TValue

    Public Delegate Function AutoFactoryDelegate(key As TKey) As TValue
End Class

Public MustInherit Class FactoryCacheBase
    Public Enum PurgePolicies
        Never
        LowTick
        MediumTick
        HighTick
        OnClientChanges
        OnDataChanges
        Custom
        DoNotCache
        LastUse
        ReleasedDisposed
        InvokedDeactivate
    End Enum
End Class
End Namespace
