''' <summary>
''' The queue behind the developer stub's queue test: an item's text key turns an equal item away
''' only until the item has been taken.
''' </summary>
Public Class TaskQueueTests

    <Fact>
    Public Async Function ItemTakenAgainInTheSameRunCanBeQueuedLater() As Task
        Dim queue As TaskQueue(Of Integer) = Nothing
        Dim processed As New List(Of Integer)
        Dim action As Func(Of Integer, Task) = Async Function(item)
                                                   processed.Add(item)
                                                   ' While 2 runs, 1 (done earlier in this run) is queued once more.
                                                   If item = 2 Then Await queue.Enqueue(1)
                                               End Function
        queue = New TaskQueue(Of Integer)(action, Sub(locked)
                                                  End Sub, autoProcessDelay:=-1, operationalDelay:=0)
        Await queue.Enqueue(1)
        Await queue.Enqueue(2)

        Assert.True(Await queue.CleanUp(5000))
        Assert.Equal({1, 2}, processed)
        Assert.True(Await queue.Enqueue(1))
    End Function

    <Fact>
    Public Async Function ItemQueuedAfterItsLaneFinishedIsProcessedAfterTheRun() As Task
        Dim slow As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        Dim processed As New Concurrent.ConcurrentQueue(Of Integer)
        Dim action As Func(Of Integer, Task) = Async Function(item)
                                                   processed.Enqueue(item)
                                                   If item = 2 Then Await slow.Task
                                               End Function
        Dim queue As New TaskQueue(Of Integer)(action, Sub(locked)
                                                       End Sub, autoProcessDelay:=10, parallelism:=2, operationalDelay:=0)
        Await queue.Enqueue(1)
        Await queue.Enqueue(2)
        Do While processed.Count < 2
            Await Task.Delay(10)
        Loop
        ' Lane 1 is done with 1 while lane 2 still waits in 2; 3 goes to lane 1.
        Await Task.Delay(200)
        Await queue.Enqueue(3)
        slow.SetResult(True)

        Assert.True(Await queue.CleanUp(5000))
        Assert.Equal({1, 2, 3}, processed.OrderBy(Function(i) i))
    End Function

End Class
