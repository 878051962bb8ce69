''' <summary>
''' Provides a generic interface for executing jobs in the background asynchronously. Uses a queueing system so the number of simultaneous
''' jobs can be limited.
''' </summary>
Public Class TaskManager
    ''' <summary>
    ''' Instantiate a new BackgroundManager
    ''' </summary>
    Public Sub New()
        RunningJobs = New Dictionary(Of Guid, TaskWorkerBase)
        WaitingJobs = New Queue(Of TaskWorkerBase)
        Profiles = New Dictionary(Of Guid, TaskProfile)
    End Sub

    Private _MaxThreads As Integer = 100
    ''' <summary>
    ''' Gets or sets the number of simultaneous background tasks that will be allowed.
    ''' </summary>
    Public Property MaxThreads() As Integer
        Get
            Return _MaxThreads
        End Get
        Set(ByVal value As Integer)
            _MaxThreads = value
        End Set
    End Property


    Private _IsProfilingEnabled As Boolean = True
    ''' <summary>
    ''' Gets or sets whether or not to collect timing data on the jobs that are submitted.
    ''' </summary>
    Public Property IsProfilingEnabled() As Boolean
        Get
            Return _IsProfilingEnabled
        End Get
        Set(ByVal value As Boolean)
            _IsProfilingEnabled = value
        End Set
    End Property

    Private _Provider As ITaskWorkProviderBase
    ''' <summary>
    ''' Gets or sets a work provider to run when enqueing jobs.
    ''' </summary>
    Public Property Provider As ITaskWorkProviderBase
        Get
            Return _Provider
        End Get
        Set(ByVal value As ITaskWorkProviderBase)
            _Provider = value
        End Set
    End Property


    Private _RunningJobs As Dictionary(Of Guid, TaskWorkerBase)
    ''' <summary>
    ''' Internal dictionary of running jobs.
    ''' </summary>
    Private Property RunningJobs() As Dictionary(Of Guid, TaskWorkerBase)
        Get
            Return _RunningJobs
        End Get
        Set(ByVal value As Dictionary(Of Guid, TaskWorkerBase))
            _RunningJobs = value
        End Set
    End Property

    Private _WaitingJobs As Queue(Of TaskWorkerBase)
    ''' <summary>
    ''' Internal queue of jobs waiting to be run.
    ''' </summary>
    Private Property WaitingJobs() As Queue(Of TaskWorkerBase)
        Get
            Return _WaitingJobs
        End Get
        Set(ByVal value As Queue(Of TaskWorkerBase))
            _WaitingJobs = value
        End Set
    End Property

    Private _Profiles As Dictionary(Of Guid, TaskProfile)
    ''' <summary>
    ''' Internal collection of performance timers.
    ''' </summary>
    Private Property Profiles() As Dictionary(Of Guid, TaskProfile)
        Get
            Return _Profiles
        End Get
        Set(ByVal value As Dictionary(Of Guid, TaskProfile))
            _Profiles = value
        End Set
    End Property

    ''' <summary>
    ''' Runs once the work delegate has returned and before the completion callback. The job still
    ''' sits in RunningJobs, so this RunNextJob call starts a job only if a slot was already free,
    ''' for example after MaxThreads was raised.
    ''' </summary>
    Friend Sub ExecutionCompleted(ByVal JobID As Guid)
        'Executes when the actual work is finished, but bookkeeping is not yet completed
        If IsProfilingEnabled Then Me.Profiles(JobID).Measure(TaskProfile.MeasurePoints.StopExecution)
        RunNextJob()
    End Sub

    Friend Sub JobCompleted(ByVal JobID As Guid)
        ' Profiles holds an entry only for jobs enqueued while profiling was on; switching
        ' profiling on while such jobs are still pending makes this lookup throw.
        If IsProfilingEnabled Then Me.Profiles(JobID).Measure(TaskProfile.MeasurePoints.DoneFinalizing)
        ' The slot is freed only after the completion callback has run. Removing the entry lets
        ' the following RunNextJob start one waiting job in its place.
        Me.RunningJobs(JobID).Dispose()
        RunningJobs.Remove(JobID)
        RunNextJob()
    End Sub

    Private Sub RunJob(ByVal job As TaskWorkerBase)
        ' The job must be registered before Start, because its completion looks itself up here by
        ' ID.
        RunningJobs(job.ID) = job
        If IsProfilingEnabled Then Me.Profiles(job.ID).Measure(TaskProfile.MeasurePoints.StartExecution)
        RunningJobs(job.ID).Start()
    End Sub

    Private Sub EnqueueNewJob(ByVal job As TaskWorkerBase)
        WaitingJobs.Enqueue(job)
        ' The profile's stopwatch starts here, so every measurement counts milliseconds since
        ' enqueue.
        If IsProfilingEnabled Then Me.Profiles(job.ID) = New TaskProfile
        RunNextJob()
    End Sub

    Private Sub RunNextJob()
        ' Starts one job per call and recurses until the queue is empty or RunningJobs reaches
        ' MaxThreads. With 100 free slots and 100 queued jobs that is 100 nested calls. With
        ' MaxThreads at zero or below, nothing ever leaves the queue.
        If Not WaitingJobs.Count = 0 Then
            If WaitingJobs.Count > 0 And RunningJobs.Count < MaxThreads Then
                RunJob(WaitingJobs.Dequeue)
                RunNextJob()
            End If
        End If
    End Sub

    Public Sub EnqueueJob(ByVal [WorkCall] As TaskWorkEventHandler, ByVal [CompletedCall] As TaskCompletedEventHandler)
        ' TaskWorker does not keep the argument, so Nothing is passed.
        Me.EnqueueNewJob(New TaskWorker(Me, [WorkCall], [CompletedCall], Nothing))
    End Sub

    Public Sub EnqueueJob(ByVal [CompletedCall] As TaskCompletedEventHandler)
        ' Provider must implement ITaskWorkProvider when this is called, otherwise DirectCast
        ' throws InvalidCastException here, before anything is queued.
        EnqueueNewJob(New TaskWorker(Me, AddressOf DirectCast(Provider, ITaskWorkProvider).LoadData, [CompletedCall], Nothing))
    End Sub

    Public Sub EnqueueJob(ByVal ResultHandler As ITaskResultProcessor)
        ' ProcessResult is bound to this ResultHandler instance now, and it receives the result
        ' when the job completes.
        EnqueueNewJob(New TaskWorker(Me, AddressOf DirectCast(Provider, ITaskWorkProvider).LoadData, New TaskCompletedEventHandler(AddressOf ResultHandler.ProcessResult), Nothing))
    End Sub

    Public Sub EnqueueJob(Of TArgument, TResult)(ByVal [WorkCall] As TaskWorkEventHandler(Of TArgument, TResult), ByVal [CompletedCall] As TaskCompletedEventHandler(Of TArgument, TResult), ByVal Argument As TArgument)
        Me.EnqueueNewJob(New TaskWorker(Of TArgument, TResult)(Me, [WorkCall], [CompletedCall], Argument))
    End Sub

    Public Sub EnqueueJob(Of TArgument, TResult)(ByVal CompletedCall As TaskCompletedEventHandler(Of TArgument, TResult), ByVal Argument As TArgument)
        ' Provider must implement ITaskWorkProvider with exactly these type arguments for the cast
        ' to succeed.
        EnqueueNewJob(New TaskWorker(Of TArgument, TResult)(Me, AddressOf DirectCast(Provider, ITaskWorkProvider(Of TArgument, TResult)).LoadData, CompletedCall, Argument))
    End Sub

    Public Sub EnqueueJob(Of TArgument, TResult)(ByVal ResultHandler As ITaskResultProcessor(Of TArgument, TResult), ByVal Argument As TArgument)
        EnqueueNewJob(New TaskWorker(Of TArgument, TResult)(Me, AddressOf DirectCast(Provider, ITaskWorkProvider(Of TArgument, TResult)).LoadData, New TaskCompletedEventHandler(Of TArgument, TResult)(AddressOf ResultHandler.ProcessResult), Argument))
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("BackgroundManager: {0}/{1} running, {2} in queue", _
                             Me.RunningJobs.Count, Me.MaxThreads, Me.WaitingJobs.Count)
    End Function

End Class
