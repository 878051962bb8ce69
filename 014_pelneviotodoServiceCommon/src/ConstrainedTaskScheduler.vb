Namespace Global.System.Threading.Tasks

    ''' <summary>
    ''' A task scheduler that runs at most MaximumTaskCount of its tasks at a time on the thread pool,
    ''' in the order they were queued. SharepointProvider sets it to 1 so that its queries on the one
    ''' shared client context run one after another.
    ''' </summary>
    Public Class ConstrainedTaskScheduler
        Inherits TaskScheduler

        Private ReadOnly _Tasks As New LinkedList(Of Task)
        Private _Running As Integer

        <ThreadStatic>
        Private Shared _IsWorker As Boolean

        Public Property MaximumTaskCount As Integer = Environment.ProcessorCount

        Public Overrides ReadOnly Property MaximumConcurrencyLevel As Integer
            Get
                Return Math.Max(1, MaximumTaskCount)
            End Get
        End Property

        Protected Overrides Sub QueueTask(task As Task)
            SyncLock _Tasks
                _Tasks.AddLast(task)
                If _Running < MaximumConcurrencyLevel Then
                    _Running += 1
                    ThreadPool.UnsafeQueueUserWorkItem(AddressOf RunQueued, Nothing)
                End If
            End SyncLock
        End Sub

        Private Sub RunQueued(state As Object)
            _IsWorker = True
            Try
                Do
                    Dim nextTask As Task
                    SyncLock _Tasks
                        If _Tasks.Count = 0 Then
                            _Running -= 1
                            Exit Do
                        End If
                        nextTask = _Tasks.First.Value
                        _Tasks.RemoveFirst()
                    End SyncLock
                    TryExecuteTask(nextTask)
                Loop
            Finally
                _IsWorker = False
            End Try
        End Sub

        ''' <summary>
        ''' Only a thread already running one of this scheduler's tasks may run another inline, so
        ''' the limit holds.
        ''' </summary>
        Protected Overrides Function TryExecuteTaskInline(task As Task, taskWasPreviouslyQueued As Boolean) As Boolean
            If Not _IsWorker Then Return False
            If taskWasPreviouslyQueued AndAlso Not TryDequeue(task) Then Return False
            Return TryExecuteTask(task)
        End Function

        Protected Overrides Function TryDequeue(task As Task) As Boolean
            SyncLock _Tasks
                Return _Tasks.Remove(task)
            End SyncLock
        End Function

        Protected Overrides Function GetScheduledTasks() As IEnumerable(Of Task)
            SyncLock _Tasks
                Return _Tasks.ToArray()
            End SyncLock
        End Function

    End Class

End Namespace
