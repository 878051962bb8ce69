''' <summary>
''' Records where a cached value came from, where Hit is true only for the Memory or Disk origins;
''' the generic subclass carries either data with its origin or, for Fault, the exception.
''' </summary>
Public MustInherit Class CacheResult

  Public Enum Origins
    Fault
    Memory
    Disk
    Source
  End Enum

  Public Origin As Origins

  ReadOnly Property Hit As Boolean
    Get
      Return Origin = Origins.Memory Or Origin = Origins.Disk
    End Get
  End Property

End Class
Public Class CacheResult(Of TData) : Inherits CacheResult

  Public Data As TData
  Public AggregateException As Exception

  ''' <summary>
  ''' A Fault result leaves Data at the default value of TData.
  ''' </summary>
  Sub New(aggregateException As Exception)
    Me.AggregateException = aggregateException
    Me.Origin = Origins.Fault
  End Sub
  Sub New(data As TData, origin As CacheResult.Origins)
    Me.Data = data
    Me.Origin = origin
  End Sub

End Class
