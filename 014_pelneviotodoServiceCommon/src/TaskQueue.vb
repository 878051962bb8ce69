' Holds items in numbered lanes and drains them concurrently through a caller-supplied processor,
' which is either async or synchronous. Items are deduplicated by their text form. Enqueue records
' an item's text key under the shared lock, places the item in the current lane and moves to the
' next lane in turn. When auto-processing is on, Enqueue schedules StartProcessing through
' ActionDelayer under this queue's ID. StartProcessing runs one worker per lane, and the lane
' counters and text keys it touches are shared with callers, so they change under _Lock. CleanUp
' polls until the queue is empty or a timeout passes.
Imports System.Collections.Concurrent
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports Nito.AsyncEx

Public Class TaskQueue(Of TItem)
    Inherits GalaSoft.MvvmLight.ObservableObject
    Implements ICleanUp

    Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())

    Private _ID As String

    ''' <summary>
    ''' A Nothing or empty value is replaced on first read by a new GUID string, so each queue gets
    ''' its own key for ActionDelayer.
    ''' </summary>
    Public Property ID As String
        Get
            If _ID = "" Then
                _ID = Guid.NewGuid.ToString
            End If
            Return _ID
        End Get
        Set(value As String)
            _ID = value
        End Set
    End Property

    Protected _OperationDelay As Integer = 0
    Protected _Parallelism As Integer = 1
    ''' <summary>
    ''' A negative value turns auto-processing off, which AutoProcessing reports; the constructors
    ''' default it to 1000.
    ''' </summary>
    Protected _AutoProcessDelay As Integer = -1
    Protected _BreakOnError As Boolean
    Protected _AsyncItemProcessor As Func(Of TItem, Task)
    Protected _ItemProcessor As ItemProcessorDelegate

    ''' <summary>
    ''' Item counts per lane, keyed by lane number from 1 to _Parallelism and created lazily.
    ''' </summary>
    Private _QueueCount As Dictionary(Of Integer, Integer)

    Public ReadOnly Property Count As Long
        Get
            If _QueueCount Is Nothing Then
                Return 0
            Else
                SyncLock _Lock
                    ' Sums the lanes under the lock, so lane counts of {1: 2, 2: 1} give 3.
                    Return _QueueCount.Values.ToArray.Sum()
                End SyncLock
            End If
        End Get
    End Property

    Public ReadOnly Property AutoProcessing As Boolean
        Get
            Return _AutoProcessDelay >= 0
        End Get
    End Property

    ''' <summary>
    ''' Reading a lane that has no entry yet adds it with 0, so callers never get a missing-key
    ''' error.
    ''' </summary>
    Protected Default Property QueueCount(i As Integer) As Integer
        Get
            SyncLock _Lock
                If _QueueCount Is Nothing Then
                    _QueueCount = New Dictionary(Of Integer, Integer)
                End If
                If Not _QueueCount.ContainsKey(i) Then
                    _QueueCount(i) = 0
                End If
                Return _QueueCount(i)
            End SyncLock
        End Get
        Set(value As Integer)
            SyncLock _Lock
                If _QueueCount Is Nothing Then
                    _QueueCount = New Dictionary(Of Integer, Integer)
                End If
                _QueueCount(i) = value
            End SyncLock
        End Set
    End Property

    Private _ConcurrentCollections As New Dictionary(Of Integer, System.Collections.Concurrent.IProducerConsumerCollection(Of TItem))
    Private _ItemQueue As Dictionary(Of Integer, AsyncCollection(Of TItem))

    Protected ReadOnly Property ItemQueue(i As Integer) As AsyncCollection(Of TItem)
        Get
            ' Only lanes 1 to _Parallelism are valid; with parallelism 2, index 0 or 3 throws.
            If (i > _Parallelism Or i < 1) Then Throw New ArgumentOutOfRangeException("Index Of ItemQueue")
            If _ItemQueue Is Nothing Then
                _ItemQueue = New Dictionary(Of Integer, AsyncCollection(Of TItem))
            End If
            If Not _ItemQueue.ContainsKey(i) Then
                ' Each lane wraps a ConcurrentQueue, so items leave a lane in the order they
                ' entered it.
                _ConcurrentCollections(i) = New ConcurrentQueue(Of TItem)
                _ItemQueue(i) = New AsyncCollection(Of TItem)(_ConcurrentCollections(i))
            End If
            Return _ItemQueue(i)
        End Get
    End Property

    Private _Bucket As Integer = 1

    ''' <summary>
    ''' Round-robin: with parallelism 3, successive adds go to lanes 1, 2, 3, 1, and so on.
    ''' </summary>
    Private Sub NextBucket()
        _Bucket += 1
        If _Bucket > _Parallelism Then
            _Bucket = 1
        End If
    End Sub

    ''' <summary>
    ''' Text keys of items queued or in progress; a key is released once its item is taken and
    ''' either processed or skipped.
    ''' </summary>
    Private _Hash As New HashSet(Of String)
    ' Lanes resume on pool threads while callers enqueue, so the text keys and lane counters
    ' change only under this lock.
    Private ReadOnly _Lock As New Object

    Public Sub New(itemAction As Func(Of TItem, Task), locker As Action(Of Boolean), Optional autoProcessDelay As Integer = 1000, Optional breakOnError As Boolean = True, Optional parallelism As Integer = 1, Optional operationalDelay As Integer = 10)


        ' The async processor is used as it is; the locker is called with True before each run and
        ' with False after it.
        _AsyncItemProcessor = itemAction
        _Parallelism = parallelism
        _OperationDelay = operationalDelay
        _AutoProcessDelay = autoProcessDelay
        _BreakOnError = breakOnError
        _Locker = locker

    End Sub
    Public Sub New(itemAction As ItemProcessorDelegate, locker As Action(Of Boolean), Optional autoProcessDelay As Integer = 1000, Optional breakOnError As Boolean = True, Optional parallelism As Integer = 1, Optional operationalDelay As Integer = 10)

        _ItemProcessor = itemAction
        ' A synchronous processor is wrapped so that each call runs on the thread pool through
        ' Task.Run.
        _AsyncItemProcessor = AddressOf SynchronizedTaskWrapper
        _Parallelism = parallelism
        _OperationDelay = operationalDelay
        _AutoProcessDelay = autoProcessDelay
        _BreakOnError = breakOnError
        _Locker = locker

    End Sub

    Protected Async Function AddItem(item As TItem) As Task(Of Long)
      Await ItemQueue(_Bucket).AddAsync(item)

        SyncLock _Lock
            ' The indexer's read and write both happen inside this outer lock, which SyncLock lets
            ' the same thread re-enter, so the increment cannot interleave with a taker's
            ' decrement.
            QueueCount(_Bucket) += 1
        End SyncLock
      NextBucket()
      RaisePropertyChanged("Count")

      Return Count

    End Function

    Private Async Function TakeItem(fromBucket As Integer, cancelToken As Threading.CancellationToken) As Task(Of TItem)

        ' Waits on the lane until an item arrives or the token is cancelled, then lowers that
        ' lane's counter.
        Dim res = Await ItemQueue(fromBucket).TakeAsync(cancelToken)

        SyncLock _Lock
            QueueCount(fromBucket) -= 1
        End SyncLock

        RaisePropertyChanged("Count")

        Return res

    End Function

    Protected Async Function ProcessQueue() As Task(Of Integer)

        Dim taskList As New List(Of Task(Of Integer))()
        ' Starts one worker per lane and sums their results, each result being the number of
        ' distinct items that lane handled.
        For i = 1 To _Parallelism
            taskList.Add(_ProcessQueue(i))
        Next

        Dim t As Task(Of Integer()) = Task.WhenAll(taskList)

        log.Debug($"Processing {taskList.Count} Tasks")

        Dim res = Await t

        Return res.Sum

    End Function
    Private Async Function _ProcessQueue(index As Integer) As Task(Of Integer)

        Try
            Dim itemhash As HashSet(Of TItem)

            ' An empty lane returns at once instead of waiting for output that may never come.
            If QueueCount(index) = 0 Then
                log.Trace("Queue {0} was empty", Function() {index})
                Return 0
            Else
                itemhash = New HashSet(Of TItem)
            End If

            Dim ct As New Threading.CancellationTokenSource

            Try
                ' The counter is tested first, so a drained lane stops without blocking.
                ' Cancellation is also tested before the wait, so after an error the loop ends
                ' without a cancellation exception.
                Do While QueueCount(index) > 0 AndAlso Not ct.IsCancellationRequested AndAlso Await ItemQueue(index).OutputAvailableAsync(ct.Token)

                    Dim nextItem = Await TakeItem(index, ct.Token)

                    ' An item already taken in this run is dropped without calling the processor
                    ' again, and its text key is released as for a processed item.
                    If itemhash.Contains(nextItem) Then
                        SyncLock _Lock
                            _Hash.Remove(nextItem.ToString())
                        End SyncLock
                        Continue Do
                    End If

                    ' Pauses before each processor call, 10 ms by default.
                    If _OperationDelay > 0 Then Await Task.Delay(_OperationDelay)

                    Try
                        Await Me._AsyncItemProcessor(nextItem)
                    Catch ex As Exception
                        log.Error(ex, "Error in Queue")
                        ' Cancelling stops only this lane; its remaining items stay queued, and
                        ' other lanes carry on.
                        If Me._BreakOnError Then ct.Cancel()
                    End Try

                    ' Even an item whose processor call failed is counted and has its key
                    ' released.
                    itemhash.Add(nextItem)
                    SyncLock _Lock
                        _Hash.Remove(nextItem.ToString())
                    End SyncLock

                Loop
            Finally
                ct.Dispose()
            End Try
            log.Trace("Queue {0} finished with {1} Items processed", Function() {index, itemhash.Count})
            Return itemhash.Count

        Catch ex As Exception
            ' Any failure in a lane is rethrown wrapped, which faults WhenAll in ProcessQueue.
            Throw New FrameworkException("Error while Processing AsyncQueue", ex)
        End Try

    End Function

    Public Async Function Enqueue(newItem As TItem) As Task(Of Boolean)

        SyncLock _Lock
            ' The check and the add share one lock, so two concurrent callers with the same text
            ' key cannot both get through.
            If _Hash.Contains(newItem.ToString()) Then

                Return False

            End If

            _Hash.Add(newItem.ToString())
        End SyncLock

        Await AddItem(newItem)

        ' No run is scheduled while one is active; the Finally block in StartProcessing picks
        ' those items up afterwards.
        If AutoProcessing AndAlso Not _IsProcessing Then
            ActionDelayer.DelayAction(ID, _AutoProcessDelay, Sub() StartProcessing())
        End If

        Return True

    End Function

    Private Async Function SynchronizedTaskWrapper(item As TItem) As Task
        Await Task.Run(Sub() _ItemProcessor(item))

    End Function

    Private _Locker As Action(Of Boolean)
    Private _IsProcessing As Boolean

    ''' <summary>
    ''' Because this is an Async Sub, its errors are caught and logged here, since no caller can
    ''' observe them.
    ''' </summary>
    Private Async Sub StartProcessing()

        _Locker(True)
        _IsProcessing = True
        log.Debug("Starting to process {0} items", Function() {Count})

        Try

            Dim pres As Integer

            pres = Await ProcessQueue()

            log.Debug("AsyncQueue processed {0} items", Function() {pres})

        Catch ex As Exception
            log.Warn(ex, "Error while Processing Queue {0}", Function() {ID})
        Finally
            ' The flag is reset and the lock released before rescheduling, so the next run can
            ' start cleanly.
            _IsProcessing = False
            _Locker(False)
            ' Items enqueued while the run was active started no run of their own.
            If AutoProcessing AndAlso Count > 0 Then ActionDelayer.DelayAction(ID, _AutoProcessDelay, Sub() StartProcessing())
        End Try

    End Sub

    Public Async Function CleanUp(timeout As Integer) As Task(Of Boolean) Implements ICleanUp.CleanUp

        ' With auto-processing off, CleanUp starts a run itself. Otherwise it relies on the
        ' scheduled run and polls every 10 ms until the queue is empty or timeout milliseconds
        ' pass.
        If Me.Count = 0 Then Return True
        If Not _IsProcessing AndAlso _AutoProcessDelay < 0 Then StartProcessing()
        Dim aTimer As New Stopwatch
        aTimer.Start()
        Do While aTimer.ElapsedMilliseconds < timeout AndAlso Me.Count > 0
            Await Task.Delay(10)
        Loop
        aTimer.Stop()

        Return Me.Count = 0

    End Function

    ''' <summary>
    ''' This is the signature of a synchronous processor, which the second constructor accepts.
    ''' </summary>
    Public Delegate Sub ItemProcessorDelegate(obj As TItem)

End Class
