Imports System.Windows
Imports System.ComponentModel
Imports pelnevio.Common.Logging
Imports System.IO
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.UpdateManager
Imports pelnevio.todoService.WPFFramework
Imports System.Windows.Interop
Imports NLog
Imports GalaSoft.MvvmLight.Threading

Public Class UpdateProgress

    Private Shared ReadOnly log As New LogService(LogManager.GetCurrentClassLogger())

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property UpdateService As DesktopUpdateManager

    ''' <summary>
    ''' UpdateService must be assigned before Loaded fires, because it becomes the DataContext for
    ''' the window's bindings. TriggerUpdate is then dispatched onto the UI thread.
    ''' </summary>
    Private Sub UpdateProgress_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        log.Debug("UpdateWindow has been Loaded")
        DataContext = UpdateService
        DispatcherHelper.CheckBeginInvokeOnUI(AddressOf TriggerUpdate)
    End Sub

    ''' <summary>
    ''' On Yes, Reinstall is started but not awaited, so this method returns while the download
    ''' runs. On No, the website is opened and the application shuts down.
    ''' </summary>
    Private Sub HandleFailedUpdate()
        Dim message As String = "Der inkrementelle Updatevorgang konnte nicht abgeschlossen werden." & Environment.NewLine & "Möchten Sie eine automatische Neuinstallation versuchen (empfohlen)?"
        If MsgBox(message, MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "Fehler beim Updatevorgang.") = MsgBoxResult.Yes Then
            Reinstall()
            Return
        Else
            MsgBox("Bitte installieren Sie todo manuell neu von https://www.todoservice.example/", MsgBoxStyle.Exclamation, "Abgebrochen")
            FileHelper.TryOpen("https://www.todoservice.example/")
            Application.Current.Shutdown()
        End If


    End Sub

    Private _FullDownloader As WebFileDownloader
    ''' <summary>
    ''' Created lazily on first access, so Reinstall's DownloadAsync and its later TargetPath read
    ''' use the same instance and the same temporary directory.
    ''' </summary>
    Public ReadOnly Property FullDownloader As WebFileDownloader
        Get
            If _FullDownloader Is Nothing Then
                Dim tempDirContainer As New FileHelper.TempDir
                _FullDownloader = New WebFileDownloader("https://download.todoservice.example/todoServiceWin/stable/todoServiceWinSetup.exe", tempDirContainer.Path, "todoFullInstall.exe")
            End If

            Return _FullDownloader
        End Get
    End Property

    ''' <summary>
    ''' Both a False result and any exception lead to HandleFailedUpdate. Only a True result
    ''' restarts the application through Squirrel.
    ''' </summary>
    Private Async Sub TriggerUpdate()
        Try
            log.Debug("Applying Update")
            Dim updateResult = Await UpdateService.DownloadAndApplyUpdate(0)


            If updateResult Then
                Squirrel.UpdateManager.RestartApp()
            Else
                HandleFailedUpdate()
            End If


        Catch ex As Exception
            log.Warn(ex, "Error in TriggerUpdate")
            HandleFailedUpdate()
        End Try

    End Sub

    ''' <summary>
    ''' The installer is opened only if the download succeeded. The application shuts down on every
    ''' path, and the returned value reflects the download alone, not whether opening the installer
    ''' worked.
    ''' </summary>
    Private Async Function Reinstall() As Task(Of Boolean)

        Dim downloadSuccess = Await FullDownloader.DownloadAsync

        If downloadSuccess AndAlso FileHelper.TryOpen(FullDownloader.TargetPath) Then
            Application.Current.Shutdown()
        Else
            MsgBox("Download fehlgeschlagen. Bitte installieren Sie todo manuell neu von https://download.todoservice.example/", MsgBoxStyle.Exclamation, "Fehlgeschlagen")
            FileHelper.TryOpen("https://www.todoservice.example/")
            Application.Current.Shutdown()
        End If
        Return downloadSuccess
    End Function


    ''' <summary>
    ''' Every close request is cancelled, so the window can only disappear through a shutdown or
    ''' restart triggered by the update flow.
    ''' </summary>
    Private Sub DenyClosing(sender As Object, e As CancelEventArgs)
        Me.Title = "Bitte warten Sie, bis das Update abgeschlossen ist."
        e.Cancel = True
    End Sub


End Class
