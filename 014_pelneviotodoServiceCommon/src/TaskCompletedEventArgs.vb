''' <summary>
''' Wraps a BackgroundWorker's RunWorkerCompletedEventArgs. The generic subclass adds a typed view
''' of the result and a check for whether a usable result exists.
''' </summary>
Public Class TaskCompletedEventArgs
    Public Property BGWorkerCompletedEventArgs As System.ComponentModel.RunWorkerCompletedEventArgs
    Public Sub New(e As System.ComponentModel.RunWorkerCompletedEventArgs)
        BGWorkerCompletedEventArgs = e
    End Sub
End Class
Public Class TaskCompletedEventArgs(Of TResult) : Inherits TaskCompletedEventArgs
    Public Sub New(e As System.ComponentModel.RunWorkerCompletedEventArgs)
        MyBase.New(e)
    End Sub
    ReadOnly Property HasResult As Boolean
        Get
            ' A result counts only if the work neither failed nor was cancelled and returned
            ' non-null. Reading Result after an error or cancel throws instead.
            Return BGWorkerCompletedEventArgs.Error Is Nothing AndAlso Not BGWorkerCompletedEventArgs.Cancelled AndAlso BGWorkerCompletedEventArgs.Result IsNot Nothing
        End Get
    End Property
    Public ReadOnly Property Result As TResult
        Get
            Return BGWorkerCompletedEventArgs.Result
        End Get
    End Property
End Class
