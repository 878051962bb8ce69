''' <summary>
''' Helper class to time when tasks are executed.
''' </summary>
Public Class TaskProfile

    ''' <summary>
    ''' Points recorded by Measure; each one stores milliseconds since this profile was constructed,
    ''' not since the previous point.
    ''' </summary>
    Public Enum MeasurePoints
        StartExecution
        StopExecution
        DoneFinalizing
    End Enum

    ''' <summary>
    ''' Timing starts at construction, which TaskManager does when a job is enqueued, so
    ''' StartExecution measures time spent queued.
    ''' </summary>
    Public Sub New()
        Stopwatch.Start()
    End Sub

    Private _Timings As New Dictionary(Of MeasurePoints, Long)
    Private _Stopwatch As Stopwatch

    Private ReadOnly Property Stopwatch() As Stopwatch
        Get
            If _Stopwatch Is Nothing Then
                _Stopwatch = New Stopwatch
            End If
            Return _Stopwatch
        End Get
    End Property

    Public Sub Measure(ByVal MeasurePoint As MeasurePoints)
        ' Measuring the same point again overwrites its earlier value.
        Me._Timings(MeasurePoint) = Me._Stopwatch.ElapsedMilliseconds
        ' DoneFinalizing stops the clock, which is what lets ToString report figures instead of
        ' "still running".
        If MeasurePoint = MeasurePoints.DoneFinalizing Then Stopwatch.Stop()
    End Sub

    ''' <summary>
    ''' Each span property reads recorded points and throws KeyNotFoundException if a point it needs
    ''' was never measured.
    ''' </summary>
    Public ReadOnly Property TimeInQueue() As TimeSpan
        Get
            Return TimeSpan.FromMilliseconds(Me._Timings(MeasurePoints.StartExecution))
        End Get
    End Property

    Public ReadOnly Property TimeExecuting() As TimeSpan
        Get
            Return TimeSpan.FromMilliseconds(Me._Timings(MeasurePoints.StopExecution) - Me._Timings(MeasurePoints.StartExecution))
        End Get
    End Property

    Public ReadOnly Property TimeTotal() As TimeSpan
        Get
            Return TimeSpan.FromMilliseconds(Me._Timings(MeasurePoints.DoneFinalizing))
        End Get
    End Property

    Public ReadOnly Property TimeProcessing() As TimeSpan
        Get
            Return TimeSpan.FromMilliseconds(Me._Timings(MeasurePoints.DoneFinalizing) - Me._Timings(MeasurePoints.StopExecution))
        End Get
    End Property

    Public Overrides Function ToString() As String
        If Stopwatch.IsRunning Then
            Return "still running"
        Else
            ' Example: StartExecution 40, StopExecution 250 and DoneFinalizing 300 ms give queued
            ' 0:00.040, executing 0:00.210, processing 0:00.050, total 0:00.300.
            Return String.Format("total:{3:m\:ss\.fff} (queued: {0:m\:ss\.fff} executing: {1:m\:ss\.fff} processing:{2:m\:ss\.fff})", Me.TimeInQueue, Me.TimeExecuting, Me.TimeProcessing, Me.TimeTotal)
        End If
    End Function

End Class
