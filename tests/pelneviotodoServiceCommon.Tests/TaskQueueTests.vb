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

End Class
