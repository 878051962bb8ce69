' Typed counterpart of TaskWorker: it carries a TArgument value into the background work and gives
' the completion delegate args typed by TResult. The call order is the same, with the base Start
' hooking completion before RunWorkerNow hooks DoWork and starts the worker.
Imports System.ComponentModel

''' <summary>
''' Represents a task that is executed with a typed argument and produces a typed result
''' </summary>
Public Class TaskWorker(Of TArgument, TResult)
    Inherits TaskWorkerBase
    Private WorkCall As TaskWorkEventHandler(Of TArgument, TResult)
    Private CompletedCall As TaskCompletedEventHandler(Of TArgument, TResult)
    ''' <summary>
    ''' Stored at construction and handed to RunWorkerAsync, where it becomes
    ''' DoWorkEventArgs.Argument for WorkCall.
    ''' </summary>
    Private Argument As TArgument
    Public Sub New(ByVal Manager As TaskManager, ByVal WorkCall As TaskWorkEventHandler(Of TArgument, TResult), ByVal CompletedCall As TaskCompletedEventHandler(Of TArgument, TResult), ByVal Argument As TArgument)
        MyBase.New(Manager)
        Me.WorkCall = WorkCall
        Me.CompletedCall = CompletedCall
        Me.Argument = Argument
    End Sub
    Protected Overrides Sub DoneWorkerNow(ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' The completion args are typed by TResult only and do not include the argument.
        CompletedCall.Invoke(Me, New TaskCompletedEventArgs(Of TResult)(e))
    End Sub
    Protected Overrides Sub RunWorkerNow()
        Dim worker As BackgroundWorker = bgw
        Utilities.SetHandler(Of TaskWorker(Of TArgument, TResult), DoWorkEventHandler, DoWorkEventArgs)(
            Function(h As EventHandler(Of DoWorkEventArgs)) New DoWorkEventHandler(Sub(o, ea) h(o, ea)),
            Sub(h As DoWorkEventHandler)
                AddHandler worker.DoWork, h
            End Sub,
            Sub(h As DoWorkEventHandler)
                RemoveHandler worker.DoWork, h
            End Sub,
            Me,
            Sub(s As TaskWorker(Of TArgument, TResult), o As Object, ea As DoWorkEventArgs) s.WorkCall.Invoke(Me, New TaskDoWorkEventArgs(Of TArgument)(ea)))
        worker.RunWorkerAsync(Argument)
    End Sub
End Class
