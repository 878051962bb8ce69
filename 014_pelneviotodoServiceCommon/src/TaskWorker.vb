' Runs an untyped work delegate on a BackgroundWorker and hands the outcome to a completion
' delegate. Start in the base class hooks completion and then calls RunWorkerNow, which hooks
' DoWork and starts the worker. When the worker completes, the base class calls DoneWorkerNow.
Imports System.ComponentModel

''' <summary>
''' Represents a task that is able to get executed.
''' </summary>
Public Class TaskWorker
    Inherits TaskWorkerBase

    Private WorkCall As TaskWorkEventHandler
    Private CompletedCall As TaskCompletedEventHandler

    Public Sub New(ByVal Manager As TaskManager, ByVal WorkCall As TaskWorkEventHandler, ByVal CompletedCall As TaskCompletedEventHandler, ByVal Argument As Object)
        MyBase.New(Manager)
        Me.WorkCall = WorkCall
        Me.CompletedCall = CompletedCall
    End Sub

    Protected Overrides Sub DoneWorkerNow(ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' Wraps the BackgroundWorker's completion args in TaskCompletedEventArgs for
        ' CompletedCall.
        CompletedCall.Invoke(Me, New TaskCompletedEventArgs(e))
    End Sub

    Protected Overrides Sub RunWorkerNow()
        Dim worker As BackgroundWorker = bgw
        Utilities.SetHandler(Of TaskWorker, DoWorkEventHandler, DoWorkEventArgs)(
            Function(h As EventHandler(Of DoWorkEventArgs)) New DoWorkEventHandler(Sub(o, ea) h(o, ea)),
            Sub(h As DoWorkEventHandler)
                AddHandler worker.DoWork, h
            End Sub,
            Sub(h As DoWorkEventHandler)
                RemoveHandler worker.DoWork, h
            End Sub,
            Me,
            Sub(s As TaskWorker, o As Object, ea As DoWorkEventArgs) s.WorkCall.Invoke(Me, New TaskDoWorkEventArgs(ea)))
        ' No argument is passed, so the work delegate sees Nothing as DoWorkEventArgs.Argument.
        worker.RunWorkerAsync()
    End Sub
End Class
