Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' Runs actions after a delay. DelayAction keeps one pending action per key: a new call with the
''' same key before the delay is over replaces it and starts the delay again.
''' </summary>
Public Class ActionDelayer

    Private Shared ReadOnly _Pending As New ConcurrentDictionary(Of String, CancellationTokenSource)

    Public Shared Sub DelayAction(key As String, milliseconds As Integer, action As Action)
        Dim cts As New CancellationTokenSource
        Dim previous As CancellationTokenSource = Nothing
        _Pending.AddOrUpdate(key, cts, Function(k, old)
                                           previous = old
                                           Return cts
                                       End Function)
        If previous IsNot Nothing Then previous.Cancel()
        Task.Delay(Math.Max(0, milliseconds), cts.Token).ContinueWith(
            Sub(t)
                If t.IsCanceled Then Return
                DirectCast(_Pending, IDictionary(Of String, CancellationTokenSource)).Remove(New KeyValuePair(Of String, CancellationTokenSource)(key, cts))
                action()
            End Sub)
    End Sub

    Public Shared Sub ExecuteAfter(milliseconds As Integer, action As Action)
        Task.Delay(Math.Max(0, milliseconds)).ContinueWith(Sub(t) action())
    End Sub

End Class
