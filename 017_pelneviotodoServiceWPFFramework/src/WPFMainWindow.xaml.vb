Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities.InteractionChoices
Imports pelnevio.Common.WPFControls
Imports System.Windows.Controls.Primitives
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports pelnevio.todoService.Common
Imports Xceed.Wpf.Toolkit

Partial Public Class WPFMainWindow
    Implements GongSolutions.Wpf.DragDrop.IDropTarget

    ''' <summary>
    ''' Here the Magnifier is set programatically. From another API, this is not possible, so the
    ''' toggle can be used to enable or disable programaticaly
    ''' </summary>
    Private Sub DoToggleMagnifier(sender As Object, e As RoutedEventArgs)
        Dim _magnifier = MagnifierManager.GetMagnifier(_RootGrid)

        ' IsChecked is nullable, so an indeterminate state counts as unchecked and hides the
        ' magnifier.
        If _MagnifierButton.IsChecked = True Then
            _magnifier.Visibility = Visibility.Visible
        Else
            _magnifier.Visibility = Visibility.Collapsed
        End If
        _magnifier = Nothing
    End Sub

    Private _CommitClose As Boolean = False
    Private _ExitCode As Integer = 0

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)


    ''' <summary>
    ''' Each close request is cancelled until the shutdown has been committed. Only the second pass,
    ''' with the flag set, ends the application with the stored exit code.
    ''' </summary>
    Private Sub WPFMainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If _CommitClose = False Then
            AskForShutdown()
            ' Cancel must be set here, before the handler returns. AskForShutdown gives control
            ' back at its first Await, so its answer comes too late for this event.
            e.Cancel = True
        Else
            ' wirklich anwendung beenden!
            FrameworkApplication.Current.Shutdown(_ExitCode)
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
        ' Releasing the left button anywhere in the window tells the catcher the drag ended, even
        ' where no drop handler ran.
        AddHandler MyBase.MouseLeftButtonUp,
            Sub(s, e)
                TodoServiceLocator.GetService(Of GlobalDragCatcher).DraggingHasStopped()
            End Sub
    End Sub

    Private ReadOnly Property ShutdownProgressBar() As ChecklistProgressbarControl
        Get
            ' The lookup starts at ACP and climbs to the window resources. FindResource throws if
            ' the key is missing.
            Return DirectCast(ACP.FindResource("ShutdownProgressBar"), ChecklistProgressbarControl)
        End Get
    End Property

    Private Sub WPFMainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' ToastOwner muss gesetzt werden, sonst scheint der ZIndex im RootGrid für Popups nicht zu passen und alle Popups gehen unter!
        ' Problem ist, dass wenn Page als Window gezeigt wird, die ToastOwner div. nicht beim ersten Versuch gesetzt werden kann 
        WPFServiceLocator.ToastOwner = _VisualGrid
        WPFServiceLocator.SplashScreen.Close(TimeSpan.FromSeconds(0.3))
    End Sub

    Private Sub DragOver(dropInfo As GongSolutions.Wpf.DragDrop.IDropInfo) Implements GongSolutions.Wpf.DragDrop.IDropTarget.DragOver
        TodoServiceLocator.GetService(Of GlobalDragCatcher).DraggingStarts(dropInfo)
        ' The window only watches the drag. Leaving it not handled lets the routed drag event
        ' reach the other drop targets.
        dropInfo.NotHandled = True
    End Sub

    Private Sub Drop(dropInfo As GongSolutions.Wpf.DragDrop.IDropInfo) Implements GongSolutions.Wpf.DragDrop.IDropTarget.Drop
        TodoServiceLocator.GetService(Of GlobalDragCatcher).DraggingHasStopped()
        dropInfo.NotHandled = True
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        WPFServiceLocator.ClientSettings.ZoomFactor.Value = 1.1
    End Sub
End Class
