''' <summary>
''' Extends collection status with counts split by cache, source and failures.
''' </summary>
Public Interface IReactiveItemLoader
    Inherits ICollectionStatus

    ReadOnly Property LoadedFromCacheCount As Long
    ReadOnly Property LoadedFromSourceCount As Long
    ReadOnly Property FailedLoadCount As Long
End Interface
