Public Class ReactiveItemLoaderSettings
    Public Property ParallelIdTasks As Integer = 16
    Public Property ParallelDataTasks As Integer = 4 'How many data fetches will we do at once
    Public Property MaximumFetchSize As Integer = 1024 'How many records will we fetch at once
    Public Property MaximumQueueSize As Integer = 64 'Number of objects to keep in a queue

    Public Enum CacheMethods
        AlwaysFetchFromDatabase
        UseMemoryCache
        UseMemoryAndDiskCache
    End Enum
    Public Property CacheMethod As CacheMethods = CacheMethods.UseMemoryAndDiskCache
    ''' <summary>
    ''' True for both cache methods other than AlwaysFetchFromDatabase.
    ''' </summary>
    Public ReadOnly Property UseMemoryCache As Boolean
        Get
            Return CacheMethod <> CacheMethods.AlwaysFetchFromDatabase
        End Get
    End Property
    ''' <summary>
    ''' Only UseMemoryAndDiskCache turns this on, so disk caching always comes with memory caching.
    ''' </summary>
    Public ReadOnly Property UseDiskCache As Boolean
        Get
            Return CacheMethod = CacheMethods.UseMemoryAndDiskCache
        End Get
    End Property

    ''' <summary>
    ''' One shared instance, created on first read, so changing its properties affects every caller
    ''' that uses Default.
    ''' </summary>
    Public Shared ReadOnly Property [Default] As ReactiveItemLoaderSettings
        Get
            If _Default Is Nothing Then _Default = New ReactiveItemLoaderSettings
            Return _Default
        End Get
    End Property
    Private Shared _Default As ReactiveItemLoaderSettings
End Class
