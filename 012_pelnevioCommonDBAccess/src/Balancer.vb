''' <summary>
''' How a balancer hands its results on: Parallelism is the number of callbacks that run at once
''' (results are handed on in chunks of this size), WithMetrics switches the time and request-charge
''' measuring on.
''' </summary>
Public Class BalancerSettings
    Public Shared Property DefaultSettings As New BalancerSettings

    Public Property Parallelism As Integer = 10

    Public Property WithMetrics As Boolean = True
End Class

''' <summary>
''' State of one balanced query: time since it started [ms], items handed on, request charge per page
''' (average and highest) and whether the query is finished.
''' </summary>
Public Class BalancerMetrics
    Public Property ElapsedTime As Long
    Public Property ItemCount As Long
    Public Property AverageRU As Double
    Public Property MaxRU As Double
    Public Property Done As Boolean

    Public Overrides Function ToString() As String
        Return $"{ItemCount} items in {ElapsedTime} ms, RU avg {AverageRU:0.##} max {MaxRU:0.##}{If(Done, ", done", "")}"
    End Function
End Class

''' <summary>
''' Progress report of a balancer, sent with the balancer's ID as token.
''' </summary>
Public Class BalancerMessage
    Public Enum ReportTypes
        Count
    End Enum

    Public Property Type As ReportTypes
    Public Property Count As Long
    Public Property BalancerID As Guid

    ''' <summary>
    ''' Reports that count more items have been handed on by the balancer with the given ID.
    ''' </summary>
    Public Shared Function ReportDone(count As Integer, messenger As GalaSoft.MvvmLight.Messaging.IMessenger, id As Guid) As BalancerMessage
        Return New BalancerMessage With {.Type = ReportTypes.Count, .Count = count, .BalancerID = id}
    End Function
End Class
