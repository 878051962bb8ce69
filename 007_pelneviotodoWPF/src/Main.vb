' Entry point of the desktop client. Main takes a machine-wide single-instance lock and calls
' StartApplication; if the lock times out, the user can choose to start anyway. StartApplication
' initializes the service locator with a branch derived from the product name and runs a blocking
' update check. It then runs one of three things: the normal application with periodic update
' checks, an update-progress window, or an unknown-status window. One lazily created UpdateService
' serves the startup check, the periodic checks and background downloads. Startup exceptions end
' in HandleUncaughtException, which logs, informs the user and shuts down.
Imports System.Reflection
Imports System.Text
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.Enumerations
Imports pelnevio.todoService.UpdateManager
Imports pelnevio.todoService.WPFFramework
Imports pelnevio.todoService.WPFFramework.ViewModel

Module Main
    ''' <summary>
    ''' Maps the outcome of the startup update check to the window StartApplication runs.
    ''' </summary>
    Private Enum CheckForUpdateResults
        NoUpdateAvailable
        UpdateInProgress
        UpdateRunningInBackground
        UpdateFailed
        FailedToCheck
    End Enum

    Private ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    Public DisableCache As Boolean = False

    ''' <summary>
    ''' WPF needs its UI thread to be single-threaded apartment, and this thread runs the
    ''' application.
    ''' </summary>
    <STAThread>
    Sub Main()
        If Environment.Is64BitProcess Then
            log.Info("todo.service is running in 64Bit mode")
        Else
            log.Info("todo.service is running in 32Bit mode")
        End If
        Dim ContinueAfterError = False
        Try
            ' A fixed GUID string names the lock, so every instance competes for the same one.
            ' Disposal at the end of the Using block releases it after StartApplication returns.
            Using GlobalInstanceLock = New ThirdParty.CSharp.SingleGlobalInstance(10000, Guid.Parse("{B6EE6764-1F91-4FBC-8B81-CF577BE4CE6D}").ToString)
                StartApplication()
            End Using
        Catch ex As ThirdParty.CSharp.SingleGlobalInstance.SingleInstanceTimeoutException
            ' The German prompt reports that an instance seems to be running already and asks
            ' whether to start anyway; only Yes sets the flag.
            If MsgBox("Anscheinend läuft bereits eine Instanz von todo.Service Desktop." & Environment.NewLine & "Bitte stellen Sie sicher, dass todo auf diesem Computer nur einmal ausgeführt wird." & Environment.NewLine & Environment.NewLine & "Möchten Sie todo jetzt trotzdem starten?", MsgBoxStyle.Information Or MsgBoxStyle.YesNo, "todo läuft bereits?") = MsgBoxResult.Yes Then
                ContinueAfterError = True
            End If
        Catch ex As Exception
            HandleUncaughtException(ex)
        End Try
        ' This second start runs outside the Using block, so that instance holds no global lock.
        If ContinueAfterError Then
            StartApplication()
        End If
    End Sub

    Private Sub StartApplication()
        Try
            ' GetBranch is called here, and its result is what Init receives.
            WPFServiceLocator.Init(GetBranch)

            ' RunTests returns False, so the update check and application start always run.
            If Not RunTests() Then

                Dim CheckResult As CheckForUpdateResults = CheckForUpdate()
                Dim App = FrameworkApplication.GetApplicationInstance(Of Application)

                Select Case CheckResult
                    ' The periodic check and its handler are set up before the application runs,
                    ' so updates that appear during the session are noticed.
                    Case CheckForUpdateResults.NoUpdateAvailable, CheckForUpdateResults.UpdateRunningInBackground
                        UpdateService.StartCheckingForUpdates(60)
                        AddHandler UpdateService.UpdateAvailabilityChanged, AddressOf OnUpdateAvailabilityChanged
                        log.Info("Starting Normally")
                        App.RunApplication(My.Settings)
                        Exit Select
                    ' Any available update replaces the normal start with the progress window,
                    ' which shares the same UpdateService instance.
                    Case CheckForUpdateResults.UpdateInProgress
                        log.Info("Starting in Update Mode")
                        Dim wnd As New UpdateProgress() With {
                                .ShowActivated = True,
                                .UpdateService = UpdateService
                            }
                        App.RunApplication(wnd)
                        Exit Select
                    Case CheckForUpdateResults.FailedToCheck
                        ' Licenses are applied before the status window is shown. Failure throws
                        ' into the catch below, which reports it through HandleUncaughtException.
                        If Not Licenser.Init() Then Throw New FrameworkException("Could not apply 3rd Party Licenses")
                        log.Info("Unknown Update Status")
                        Dim wnd As New UnknownUpdateStatus()
                        App.RunApplication(wnd)
                        Exit Select
                End Select
                App = Nothing
            End If
        Catch ex As Exception
            HandleUncaughtException(ex)
        End Try
    End Sub

    Private Function RunTests() As Boolean
        Return False
    End Function

    Private Function GetBranch() As Branches
        If DebugSettings.InDebugMode Then
            log.Info("In Debug Mode - returning Branch Debug")
            Return Branches.Debug
        End If
        Try
            Dim ai As AssemblyInfo = New AssemblyInfo(Assembly.GetAssembly(GetType(Main)))
            log.Info("Determining Branch for " & ai.ProductName)
            If ai.ProductName.EndsWith("beta") Then
                log.Info("Branch is Beta")
                Return Branches.Beta
            ElseIf ai.ProductName.EndsWith("dev") Then
                log.Info("Branch is Development")
                Return Branches.Development
            Else
                log.Info("Branch is Stable")
                Return Branches.Stable
            End If
        Catch ex As Exception
            log.Error(ex, "Error while determining Branch")
            Return Branches.Undefined
        End Try
    End Function


    Private Sub HandleUncaughtException(ex As Exception)
        Try
            ' Logging sits in its own Try, so a failing logger still lets the message box and
            ' shutdown run.
            Try
                log.Error(ex, "Uncaught Exception in Main")
            Catch exLog As Exception
                '
                ' we tried
                '
            End Try

            Dim message As New StringBuilder("Eine unbehandelte Ausnahme ist aufgetreten:")
            message.AppendLine(ex.ToString())
            message.AppendLine("todo wird beendet. Es wird versucht, den Fehler in die Protokolldatei zu schreiben und die Anwendung herunterzufahren.")
            MsgBox(message.ToString(), MsgBoxStyle.Critical, "Unbehandelte Ausnahme")
            '
            ' Always try to shutdown anyway
            '
            If Not FrameworkApplication.Current Is Nothing Then FrameworkApplication.Current.Shutdown(-1)
        Catch exEx As Exception
            ' Catches failures of the message box or the shutdown itself, so this handler never
            ' throws back into Main.
            log.Error(exEx, "Error while handling Uncaught Exception")
        End Try
    End Sub

    Private _UpdateService As DesktopUpdateManager

    Public ReadOnly Property UpdateService As DesktopUpdateManager
        Get
            If _UpdateService Is Nothing Then
                _UpdateService = New DesktopUpdateManager(Utilities.GetReleaseURL(TodoServiceLocator.Branch))
            End If
            Return _UpdateService
        End Get
    End Property

    Private Function CheckForUpdate() As CheckForUpdateResults
        Try
            ' In debug mode no check is made, and the NoUpdateAvailable result still starts
            ' periodic checking in StartApplication.
            If DebugSettings.InDebugMode Then Return CheckForUpdateResults.NoUpdateAvailable
            ' Task.Run plus Result blocks the calling thread until the check finishes. An
            ' exception surfaces wrapped in an AggregateException and is turned into FailedToCheck
            ' by the catch.
            Select Case Task.Run(Function() UpdateService.CheckUpdateAvailability()).Result
                Case DesktopUpdateManager.UpdateSeverity.FailedToCheck
                    log.Warn("Update Check failed")
                    Return CheckForUpdateResults.FailedToCheck

                Case DesktopUpdateManager.UpdateSeverity.NoUpdate
                    Return CheckForUpdateResults.NoUpdateAvailable


                ' Patch, minor and major updates are all treated alike: each one stops the normal
                ' start.
                Case DesktopUpdateManager.UpdateSeverity.PatchUpdate,
                    DesktopUpdateManager.UpdateSeverity.MinorUpdate,
                    DesktopUpdateManager.UpdateSeverity.MajorUpdate
                    Return CheckForUpdateResults.UpdateInProgress

                ' An unrecognized severity counts as a failed check.
                Case Else
                    Return CheckForUpdateResults.FailedToCheck
            End Select
        Catch ex As Exception
            log.Warn(ex, "Error in CheckForUpdate")
            Return CheckForUpdateResults.FailedToCheck
        End Try
    End Function

    ''' <summary>
    ''' Holds the continuation of the latest background download; each qualifying event replaces it.
    ''' </summary>
    Dim _BackgroundUpdaterTask As Task

    Private Sub OnUpdateAvailabilityChanged(sender As Object, args As DesktopUpdateManager.UpdateAvailabilityChangedEventArgs)
        Select Case args.Severity
            ' Other severities, including FailedToCheck, are ignored here and the running session
            ' continues.
            Case DesktopUpdateManager.UpdateSeverity.PatchUpdate, DesktopUpdateManager.UpdateSeverity.MinorUpdate, DesktopUpdateManager.UpdateSeverity.MajorUpdate
                WPFServiceLocator.NotifyUser("Ein neues Update ist verfügbar. Starte Download im Hintergrund.", "_ToastNotification")
                ' The download starts without being awaited, so the handler returns at once and
                ' BackgroundUpdateDone reports the outcome later.
                _BackgroundUpdaterTask = UpdateService.DownloadAndApplyUpdate(0).ContinueWith(AddressOf BackgroundUpdateDone)
                Exit Select
        End Select
    End Sub

    ''' <summary>
    ''' A True result tells the user an update was installed and a restart is needed, and False
    ''' tells them installation failed. A faulted task is only logged, with no notification.
    ''' </summary>
    Private Sub BackgroundUpdateDone(obj As Task(Of Boolean))
        If obj.IsCompleted Then
            If Not obj.IsFaulted Then
                If obj.Result Then WPFServiceLocator.NotifyUser("Ein Update wurde installiert! Starten Sie todo neu, um die neuste Version zu verwenden.", "_ToastNotification") Else WPFServiceLocator.NotifyUser("Das Verfügbare Update konnte nicht installiert werden. Informationen in der Protokolldatei.", "_ToastNotification")
            Else
                log.Warn(obj.Exception, "Error in UpdateTask")
            End If
        Else
            log.Warn("Update did not complete")
        End If
    End Sub
End Module
