' Tracks whether a collection load is running, how many items it has loaded so far and how long
' loading took, and raises property-change notifications so bindings follow along. A caller claims
' the busy state with TrySetBusy, which resets the loaded count and starts timing. It then counts
' items through CountInterlocked and finally calls SetIdle, which stops the clock and publishes
' the durations.
Imports GalaSoft.MvvmLight
Imports pelnevio.todoService.Common
Imports System.ComponentModel

'In devexpress docs called 'Collection View Model'
Public Class CollectionStatus
    Inherits ObservableObject
    Implements ICollectionStatus

    Private _Other As ICollectionStatus
    ''' <summary>
    ''' Never reset, so it accumulates time across all busy periods; _LastTotalBusyTime remembers
    ''' its reading at the previous stop.
    ''' </summary>
    Private _BusyStopWatch As New Stopwatch
    Private _LastBusyTime As Long
    Private _LastTotalBusyTime As Long

    ''' <summary>
    ''' 0 means idle and -1 means busy; it is changed only through Interlocked, so concurrent
    ''' callers see a single winner.
    ''' </summary>
    Private _Busy As Integer = 0
    Private _ExpectedTotalCount As Long
    Private _LoadedCount As Long


    Public Property Other As ICollectionStatus
        Get
            Return _Other
        End Get
        Set(value As ICollectionStatus)
            _Other = value
        End Set
    End Property

    ''' <summary>
    ''' use only from count-callback function
    ''' </summary>
    Public Sub CountInterlocked(Optional publish As Boolean = False)
        System.Threading.Interlocked.Increment(_LoadedCount)
        If publish Then
            RaisePropertyChanged(Function() LoadedCount)
        End If
    End Sub

    Public ReadOnly Property TotalBusyTime As Long
        Get
            Return _BusyStopWatch.ElapsedMilliseconds
        End Get
    End Property

    Public ReadOnly Property LastBusyTime As Long
        Get
            Return _LastBusyTime
        End Get
    End Property

    Private Sub StopMeasuring()
        _BusyStopWatch.Stop()
        ' Difference of cumulative readings: after busy periods of 300 ms and 200 ms,
        ' TotalBusyTime is 500 and LastBusyTime is 500 - 300 = 200.
        _LastBusyTime = TotalBusyTime - _LastTotalBusyTime
        _LastTotalBusyTime = TotalBusyTime
        RaisePropertyChanged(Function() TotalBusyTime)
        RaisePropertyChanged(Function() LastBusyTime)
    End Sub
    Public Function TrySetBusy() As Boolean
        ' Only the caller that moves the flag from 0 to -1 gets True; a second caller while busy
        ' gets False and changes nothing.
        If System.Threading.Interlocked.CompareExchange(_Busy, -1, 0) = 0 Then
            _BusyStopWatch.Start()
            System.Threading.Interlocked.Exchange(_LoadedCount, 0)
            RaisePropertyChanged(Function() LoadedCount)
            RaisePropertyChanged(Function() IsBusy)
            Return True
        End If
        Return False
    End Function
    Public Sub SetIdle()
        ' Clears the flag without checking it, then stops timing.
        System.Threading.Interlocked.Exchange(_Busy, 0)
        RaisePropertyChanged(Function() IsBusy)
        StopMeasuring()
    End Sub


    Public ReadOnly Property ExpectedTotalCount As Long Implements ICollectionStatus.ExpectedTotalCount
        Get
            Return _ExpectedTotalCount
        End Get
    End Property
    Public ReadOnly Property LoadedCount As Long Implements ICollectionStatus.LoadedCount
        Get
            Return _LoadedCount
        End Get
    End Property

    ''' <summary>
    ''' Returns whether the collection is in a busy state.
    ''' </summary>
    Public ReadOnly Property IsBusy As Boolean Implements ICollectionStatus.IsBusy
        Get
            Return _Busy < 0
        End Get
    End Property
    ''' <summary>
    ''' Returns whether the BusyIndicatorStatus of the collection is in an indeterminate state.
    ''' </summary>
    Public ReadOnly Property IsIndeterminate As Boolean Implements ICollectionStatus.IsIndeterminate
        Get
            ' Always False, whatever the load state.
            Return False
        End Get
    End Property

End Class
