' Wraps Squirrel update checks, downloads and installs behind bindable properties so a view can
' show the updater's state and progress. A periodic loop calls CheckUpdateAvailability and raises
' UpdateAvailabilityChanged only when the resulting severity differs from the previous one. After
' a successful change it pauses further checks. The caller is expected to run
' DownloadAndApplyUpdate next, which resumes checking when it finishes, whether or not it
' succeeds. Status, UpdateInfo and the progress properties are shared by all three paths and raise
' change notifications through the base Set calls.
Imports GalaSoft.MvvmLight
Imports pelnevio.Common.Logging
Imports Squirrel

Public Class DesktopUpdateManager
    Inherits ObservableObject


    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)
    Private ReadOnly _SourceURL As String


    ''' <summary>
    ''' Constructs a DesktopUpdateManager
    ''' </summary>
    ''' <param name="sourceURL">URL of Squirrel Release Repository (e.g. "http://127.0.0.1:8000/update")</param>
    Public Sub New(sourceURL As String)
        ' Each check and each download opens a fresh Squirrel manager on this URL, so only the
        ' address is kept here.
        _SourceURL = sourceURL
    End Sub


#Region "Update Availability"

    Public Event UpdateAvailabilityChanged As UpdateAvailabilityChangedEventHandler

    Public Class UpdateAvailabilityChangedEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' Carries the Status left by the check that produced this severity: Idle when the check
        ''' succeeded, Faulty when it failed.
        ''' </summary>
        Public Status As UpdaterStates
        Public Severity As UpdateSeverity
    End Class

    Public Delegate Sub UpdateAvailabilityChangedEventHandler(sender As Object, args As UpdateAvailabilityChangedEventArgs)
#End Region

#Region "User Methods"
    Private _Status As UpdaterStates = UpdaterStates.Idle
    Public Property Status As UpdaterStates
        Get
            Return _Status
        End Get
        Set(value As UpdaterStates)
            ' The base Set stores the value and raises PropertyChanged only when it differs from
            ' the current one, returning True in that case.
            MyBase.Set(Function() Status, _Status, value)
        End Set
    End Property


    Private _UpdateInfo As UpdateInfo
    Public Property UpdateInfo As UpdateInfo
        Get
            Return _UpdateInfo
        End Get
        Set(value As UpdateInfo)
            MyBase.Set(Function() UpdateInfo, _UpdateInfo, value)
        End Set
    End Property

    Private _ReportingProgress As Boolean
    Public Property ReportingProgress As Boolean
        Get
            Return _ReportingProgress
        End Get
        Set(value As Boolean)
            MyBase.Set(Function() ReportingProgress, _ReportingProgress, value)
        End Set
    End Property

    Private _CurrentProgress As Integer = 0
    Public Property CurrentProgress As Integer
        Get
            Return _CurrentProgress
        End Get
        Set(value As Integer)
            MyBase.Set(Function() CurrentProgress, _CurrentProgress, value)
        End Set
    End Property

    ''' <summary>
    ''' Used as the loop's delay; StartCheckingForUpdates overwrites this 30-second default with its
    ''' own interval, which defaults to 30 minutes.
    ''' </summary>
    Private _AutoCheckTimeSpan As TimeSpan = TimeSpan.FromSeconds(30)
    Public Property AutoCheckTimeSpan As TimeSpan
        Get
            Return _AutoCheckTimeSpan
        End Get
        Set(value As TimeSpan)
            MyBase.Set(Function() AutoCheckTimeSpan, _AutoCheckTimeSpan, value)
        End Set
    End Property

    Private _IsCheckingForUpdatesEnabled As Boolean = True
    Private Property IsCheckingForUpdatesEnabled As Boolean
        Get
            Return _IsCheckingForUpdatesEnabled
        End Get
        Set(value As Boolean)
            ' IsCheckingForUpdates is computed from this flag, so bindings to it are refreshed
            ' only when this flag actually changes.
            If MyBase.Set(Function() IsCheckingForUpdatesEnabled, _IsCheckingForUpdatesEnabled, value) Then RaisePropertyChanged(Function() IsCheckingForUpdates)
        End Set
    End Property

    Private _IsPeriodicCheckingEnabled As Boolean = False
    Private Property IsPeriodicCheckingEnabled As Boolean
        Get
            Return _IsPeriodicCheckingEnabled
        End Get
        Set(value As Boolean)
            If MyBase.Set(Function() IsPeriodicCheckingEnabled, _IsPeriodicCheckingEnabled, value) Then RaisePropertyChanged(Function() IsCheckingForUpdates)
        End Set
    End Property

    Public Property UpdateDescription As String = "Wartungsupdate - keine weitere Informationen verfügbar."

    Public ReadOnly Property IsCheckingForUpdates As Boolean
        Get
            ' Both flags must be on: stopping ends the loop, while pausing keeps the loop running
            ' but skips the check inside it.
            Return IsPeriodicCheckingEnabled AndAlso IsCheckingForUpdatesEnabled
        End Get
    End Property

    Public Sub StartCheckingForUpdates(Optional checkIntervalInMinutes As Double = 30)
        AutoCheckTimeSpan = TimeSpan.FromMinutes(checkIntervalInMinutes)
        IsPeriodicCheckingEnabled = True
        ' The loop is an Async Sub, so this call returns at its first Await and the loop keeps
        ' running on its own.
        StartUpdateLoop()
    End Sub

    Public Sub StopCheckingForUpdates()
        ' The loop notices this only after its current delay ends, then exits.
        IsPeriodicCheckingEnabled = False
    End Sub

    Public Sub PauseCheckingForUpdates()
        IsCheckingForUpdatesEnabled = False
    End Sub

    Public Sub ResumeCheckingForUpdates()
        IsCheckingForUpdatesEnabled = True
    End Sub

    Public Sub Restart()
        log.Debug("Restarting...")

        Squirrel.UpdateManager.
            RestartApp()
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Starts at NoUpdate, so a first check that also finds no update raises no event. Only the
    ''' first differing result, for example PatchUpdate, is reported.
    ''' </summary>
    Private _LastCheckedSeverity As UpdateSeverity = UpdateSeverity.NoUpdate

    Private Sub ReportProgress(obj As Integer)
        log.Debug("I'm reporting Progress")
        ReportingProgress = True
        CurrentProgress = obj
    End Sub

    Private Async Sub StartUpdateLoop()
        Do While IsPeriodicCheckingEnabled
            If IsCheckingForUpdates Then
                Dim currentSeverity = Await CheckUpdateAvailability()
                ' Events fire on transitions only. Two PatchUpdate results in a row raise a single
                ' event.
                If currentSeverity <> _LastCheckedSeverity Then
                    _LastCheckedSeverity = currentSeverity
                    If currentSeverity <> UpdateSeverity.FailedToCheck Then
                        ' A successful change pauses checking until DownloadAndApplyUpdate has
                        ' run (which resumes it). A failed check does not pause, so it is
                        ' retried on the next interval.
                        PauseCheckingForUpdates()
                    End If
                    log.Debug("Raising UpdateAvailabilityChanged: {0} - {1}", Function() New Object() {Status, currentSeverity})
                    RaiseEvent UpdateAvailabilityChanged(Me, New UpdateAvailabilityChangedEventArgs With {.Severity = currentSeverity, .Status = Status})
                End If
            End If
            ' The delay is read again on every pass, so a changed interval takes effect after the
            ' current wait.
            Await Task.Delay(AutoCheckTimeSpan)
        Loop
    End Sub

    Public Enum UpdaterStates
        Idle
        Faulty
        Checking
        UpdateAvailable
        Downloading
        Applying
        Ready
    End Enum

    Public Enum UpdateSeverity
        FailedToCheck
        NoUpdate
        PatchUpdate
        MinorUpdate
        MajorUpdate
    End Enum

    ''' <summary>
    ''' Status passes from Checking to Idle, or to Faulty on a null result or any exception. Any
    ''' exception becomes FailedToCheck instead of being thrown to the caller.
    ''' </summary>
    Public Async Function CheckUpdateAvailability() As Task(Of UpdateSeverity)
        Status = UpdaterStates.Checking
        Try
            Using Manager As New Squirrel.UpdateManager(_SourceURL)
                log.Info("Checking Update @ " & _SourceURL)
                UpdateInfo = Await Manager.CheckForUpdate(False, AddressOf ReportProgress)

                Status = UpdaterStates.Idle

                If UpdateInfo Is Nothing Then
                    log.Error(New NullReferenceException, "While trying to update from {0}, UpdateManager returned Nothing", Function() New Object() {_SourceURL})
                    Status = UpdaterStates.Faulty
                    Return UpdateSeverity.FailedToCheck
                End If


                Dim Info = UpdateInfo

                log.Debug("Update Check Result: available: {1}, currently installed: {0} ", Function() New Object() {Info.CurrentlyInstalledVersion.Version.ToString(), Info.FutureReleaseEntry.Version.ToString()})

                ' Only equality is tested here, so any version that differs from the installed one
                ' is graded by its Major and Minor parts. For installed 1.2.3: 1.2.5 gives
                ' PatchUpdate, 1.4.0 gives MinorUpdate, and 2.0.0 gives MajorUpdate.
                If Info.CurrentlyInstalledVersion.Version = Info.FutureReleaseEntry.Version Then
                    Return UpdateSeverity.NoUpdate
                ElseIf Info.CurrentlyInstalledVersion.Version.Version.Major = Info.FutureReleaseEntry.Version.Version.Major Then
                    If Info.CurrentlyInstalledVersion.Version.Version.Minor = Info.FutureReleaseEntry.Version.Version.Minor Then
                        Return UpdateSeverity.PatchUpdate
                    Else
                        Return UpdateSeverity.MinorUpdate
                    End If
                Else
                    Return UpdateSeverity.MajorUpdate
                End If

            End Using
        Catch ex As Exception
            log.Error(ex, "Error while trying to update from {0}", Function() New Object() {_SourceURL})
            Status = UpdaterStates.Faulty
            Return UpdateSeverity.FailedToCheck
        End Try
    End Function

    ''' <summary>
    ''' Depends on UpdateInfo from the last successful check. If that is Nothing, nothing is
    ''' downloaded and True is still returned. delayEachStep is in milliseconds; it only spaces out
    ''' the Downloading, Applying and Ready states so each stays visible for a while.
    ''' </summary>
    Public Async Function DownloadAndApplyUpdate(Optional delayEachStep As Integer = 0) As Task(Of Boolean)
        Try
            If UpdateInfo IsNot Nothing Then
                Using Manager As New Squirrel.UpdateManager(_SourceURL)
                    log.Debug("Downloading Update...")
                    Status = UpdaterStates.Downloading
                    ' Progress callbacks from both the download and the apply step go to
                    ' ReportProgress, so CurrentProgress restarts its count for each step.
                    Await Manager.DownloadReleases(UpdateInfo.ReleasesToApply, AddressOf ReportProgress)
                    If delayEachStep > 0 Then Await Task.Delay(delayEachStep)
                    Status = UpdaterStates.Applying

                    Await Manager.ApplyReleases(UpdateInfo, AddressOf ReportProgress)
                    If delayEachStep > 0 Then Await Task.Delay(delayEachStep)
                    Status = UpdaterStates.Ready
                    If delayEachStep > 0 Then Await Task.Delay(delayEachStep)

                End Using
            End If
        Catch ex As Exception
            log.Warn(ex, "Error while trying do download or apply update from {0}", Function() New Object() {_SourceURL})
            Status = UpdaterStates.Faulty
            Return False
        Finally
            ' Finally also runs before Return False, so on success and on failure the consumed
            ' UpdateInfo is cleared. Checking is resumed as well, undoing the pause set by the
            ' loop after it reported a change.
            UpdateInfo = Nothing
            ResumeCheckingForUpdates()
        End Try

        Return True

    End Function




#End Region
End Class
