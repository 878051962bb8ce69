Imports System.Threading.Tasks
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports NLog

''' <summary>
''' IOfflineCache that keeps nothing: every read goes straight to the loader, and every write or
''' lifecycle call reports success at once.
''' </summary>
Public Class NoCache
    Implements IOfflineCache(Of String)

    Private Shared ReadOnly log As _
        New LogService(LogManager.GetCurrentClassLogger())

    Private Shared _Singleton As NoCache

    ''' <summary>
    ''' Created on first access and reused afterwards.
    ''' </summary>
    Public Shared ReadOnly Property Singleton As NoCache
        Get
            If _Singleton Is Nothing Then
                _Singleton = New NoCache
            End If
            Return _Singleton
        End Get
    End Property

    Private _Status As CacheStatus

    Public ReadOnly Property Status As CacheStatus Implements IOfflineCache(Of String).Status
        Get
            ' Created on first access, so Status is never Nothing.
            If _Status Is Nothing Then _Status = New CacheStatus
            Return _Status
        End Get
    End Property

    Public Function StoreDataAsync(Of T)(key As String, data As T) As Task(Of Boolean) Implements IOfflineCache(Of String).StoreDataAsync
        ' The data is discarded, but True is returned so callers treat the store as done.
        Return Task.FromResult(True)
    End Function

    Public Function TryGetDataAsync(Of TData)(key As String, loader As IOfflineCache(Of String).LoadDataDelegate(Of TData)) As Task(Of TData) Implements IOfflineCache(Of String).TryGetDataAsync
        ' Status.Total is called for each read, then the loader's task is returned unchanged,
        ' since nothing is ever stored that could be served instead.
        Status.Total()
        Return loader(key)
    End Function

    ''' <summary>
    ''' Nothing is held, so shutdown, clearing and initialization all complete immediately.
    ''' </summary>
    Public Function ShutdownAsync() As Task(Of Boolean) Implements IOfflineCache(Of String).ShutdownAsync
        Return Task.FromResult(True)
    End Function

    Public Function ClearCache() As Task Implements IOfflineCache(Of String).ClearCache
        Return Task.CompletedTask
    End Function

    Public Function InitializeAsync() As Task(Of Boolean) Implements IOfflineCache(Of String).InitializeAsync
        Return Task.FromResult(True)
    End Function
End Class
