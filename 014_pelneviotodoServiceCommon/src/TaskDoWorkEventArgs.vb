''' <summary>
''' Wraps a BackgroundWorker's DoWorkEventArgs so work code can set the result that reaches the
''' completed event. A generic subclass exposes the argument as T.
''' </summary>
Public Class TaskDoWorkEventArgs
    Protected Property BGWorkerDoWorkEventArgs As System.ComponentModel.DoWorkEventArgs
    Public Sub New(e As System.ComponentModel.DoWorkEventArgs)
        BGWorkerDoWorkEventArgs = e
    End Sub
    Public Sub SetResult(result As Object)
        BGWorkerDoWorkEventArgs.Result = result
    End Sub
End Class
Public Class TaskDoWorkEventArgs(Of T) : Inherits TaskDoWorkEventArgs
    Public Sub New(e As System.ComponentModel.DoWorkEventArgs)
        MyBase.New(e)
    End Sub
    Public ReadOnly Property Argument As T
        Get
            ' The Object argument is converted to T implicitly, so an argument of another type
            ' fails at this read.
            Return BGWorkerDoWorkEventArgs.Argument
        End Get
    End Property

End Class
