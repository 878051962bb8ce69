Public Class AsyncQueue
    Inherits Concurrent.ConcurrentQueue(Of Task)

    Private _RunningTask As Task

    Public Function RunTasks() As Task

        ' Dequeues at most one task; later calls return that same task.
        If _RunningTask Is Nothing Then
            If Me.Count = 0 Then Return Task.CompletedTask
            Me.TryDequeue(_RunningTask)
        End If

        Return _RunningTask

    End Function

End Class
