Imports GalaSoft.MvvmLight.CommandWpf
Imports System.ComponentModel
Imports pelnevio.Common.Logging
Imports System.Windows.Navigation
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.UpdateManager
Imports pelnevio.todoService.WPFFramework
Imports System.Windows.Interop
Imports NLog

Public Class UnknownUpdateStatus
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' While _KeepOpen is True, every close attempt is cancelled. Otherwise the settings are stored
    ''' and MainWindow is cleared, so this window no longer holds that role before the main window
    ''' is shown.
    ''' </summary>
    Private Sub DenyClosing(sender As Object, e As CancelEventArgs)
        If _KeepOpen Then
            e.Cancel = True
        Else
            FrameworkApplication.Current.SetSettings(My.Settings)
            Application.Current.MainWindow = Nothing
            FrameworkApplication.Current.ShowMainWindow()
        End If
    End Sub


    Private _StartAnywayCommand As New RelayCommand(Of Boolean)(AddressOf StartAnywayExecute)
    Public ReadOnly Property StartAnywayCommand As RelayCommand(Of Boolean)
        Get
            Return Me._StartAnywayCommand
        End Get
    End Property

    ''' <summary>
    ''' Starts as True, so closing only succeeds after StartAnywayExecute(True) has cleared it.
    ''' </summary>
    Dim _KeepOpen As Boolean = True
    ''' <summary>
    ''' On True the flag is cleared before Close, so DenyClosing takes its non-cancel branch. On
    ''' False the whole application shuts down instead of continuing.
    ''' </summary>
    Private Sub StartAnywayExecute(obj As Boolean)
        If obj Then
            _KeepOpen = False
            Me.Close()
        Else
            Application.Current.Shutdown()
        End If
    End Sub

    Private Sub Hyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        ' Hands the link's absolute URI to the shell's default handler and marks the navigation as
        ' handled.
        System.Diagnostics.Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
        e.Handled = True
    End Sub
End Class
