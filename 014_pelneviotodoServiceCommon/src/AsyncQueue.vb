Public Class AsyncQueue
    Inherits Concurrent.ConcurrentQueue(Of Task)

    Private _RunningTask As Task

    Public Function RunTasks() As Task

        ' Dequeues the next task once the running one has completed; until then, calls return
        ' that same task.
        If _RunningTask Is Nothing OrElse _RunningTask.IsCompleted Then
            If Me.Count = 0 Then Return Task.CompletedTask
            Me.TryDequeue(_RunningTask)
        End If

        Return _RunningTask

    End Function

End Class
