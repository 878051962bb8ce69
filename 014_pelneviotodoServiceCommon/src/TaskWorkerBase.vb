Imports System.ComponentModel

''' <summary>
''' Base for queued jobs. TaskManager calls Start once, and the job reports back through
''' ExecutionCompleted and then JobCompleted.
''' </summary>
Public MustInherit Class TaskWorkerBase
    Implements IDisposable

    ''' <summary>
    ''' The BackgroundWorker implementation that gets used to execute this task.
    ''' </summary>
    Private _bgw As BackgroundWorker

    Protected MustOverride Sub DoneWorkerNow(ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
    Protected MustOverride Sub RunWorkerNow()

    Protected Friend Sub New(ByVal Manager As TaskManager)
        Me.Manager = Manager
    End Sub

    ''' <summary>
    ''' Start the task's work.
    ''' </summary>
    Friend Sub Start()
        Dim worker As BackgroundWorker = bgw
        ' The completion handler is attached before RunWorkerNow starts the work, so a quick
        ' finish cannot be missed.
        Utilities.SetHandler(Of TaskWorkerBase, RunWorkerCompletedEventHandler, RunWorkerCompletedEventArgs)(
            Function(h As EventHandler(Of RunWorkerCompletedEventArgs)) New RunWorkerCompletedEventHandler(Sub(o, ea) h(o, ea)),
            Sub(h As RunWorkerCompletedEventHandler)
                AddHandler worker.RunWorkerCompleted, h
            End Sub,
            Sub(h As RunWorkerCompletedEventHandler)
                RemoveHandler worker.RunWorkerCompleted, h
            End Sub,
            Me,
            Sub(s As TaskWorkerBase, o As Object, ea As RunWorkerCompletedEventArgs) s.JobDone(o, ea))
        RunWorkerNow()
    End Sub

    ''' <summary>
    ''' Calls appropriate completion events and executes further cleanup.
    ''' </summary>
    Protected Sub JobDone(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' Order matters: StopExecution is recorded before the completion callback, so callback
        ' time counts as processing. The job keeps its slot until JobCompleted disposes it. An
        ' exception from DoneWorkerNow still reaches JobCompleted before it propagates.
        Me.Manager.ExecutionCompleted(ID)
        Try
            DoneWorkerNow(e)
        Finally
            Me.Manager.JobCompleted(ID)
        End Try
    End Sub

    ''' <summary>
    ''' Gets the BackgroundWorker used to execute this task.
    ''' </summary>
    Protected ReadOnly Property bgw() As BackgroundWorker
        Get
            If _bgw Is Nothing Then _bgw = New BackgroundWorker
            Return _bgw
        End Get
    End Property

    ''' <summary>
    ''' Gets the TaskManager that is handling this task.
    ''' </summary>
    Public Property Manager() As TaskManager

    Private _ID As Guid

    ''' <summary>
    ''' Gets a unique ID for this task.
    ''' </summary>
    Friend ReadOnly Property ID() As Guid
        Get
            ' Assigned on first read, which TaskManager does at enqueue or in RunJob, and
            ' unchanged afterwards.
            If Me._ID = Guid.Empty Then Me._ID = Guid.NewGuid()
            Return Me._ID
        End Get
    End Property

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' TaskManager disposes only started jobs, and Start has created _bgw through bgw.
                Me._bgw.Dispose()
            End If
        End If
        ' Set in every case, so later Dispose calls do nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region

End Class
