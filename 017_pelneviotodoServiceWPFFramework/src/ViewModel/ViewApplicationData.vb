Imports System.ComponentModel
Imports System.Xml.Serialization
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.Utilities.ConfigFileBase
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common.IconFactory
Imports GalaSoft.MvvmLight.Messaging
Imports pelnevio.Common.DBAccess
Imports pelnevio.todoService.Common.ModelFactory
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports System.Windows.Input
Imports pelnevio.todoService.MaterialDesign
Imports pelnevio.todoService.ViewModel


Namespace ViewModel

''' <summary>
''' View model titled "Anwendungseinstellungen" with icon key "settings", passed to the base
''' constructor; it holds a lazily built style preview and two commands.
''' </summary>
Public Class ViewApplicationData
    Inherits GenericViewModelBase

    Private _PreviewStyle As ViewStyle

    Public Sub New()
        MyBase.New("Anwendungseinstellungen", "settings")
    End Sub

    Public ReadOnly Property PreviewStyle As ViewStyle
        Get
            ' Built on first read from the current exported style and this view model's workspace
            ' context, with no descriptor; later reads return the same instance, so unapplied
            ' preview choices last as long as this view model.
            If _PreviewStyle Is Nothing Then _PreviewStyle = New ViewStyle(ExportResources.CurrentStyle, WorkspaceContext, Nothing)
            Return _PreviewStyle
        End Get
    End Property

    Dim _ClearCacheCommand As ICommand = New RelayCommand(AddressOf DoClearCacheAndNotify)

    Public ReadOnly Property ClearCacheCommand As ICommand
        Get
            Return _ClearCacheCommand
        End Get
    End Property

    ''' <summary>
    ''' ClearAttachmentCache returns how many files it removed, and that count goes into the toast
    ''' text; for example, 3 gives "3 Dateien aus dem Cache gelöscht".
    ''' </summary>
    Private Sub DoClearCacheAndNotify()
        Dim fileCount As Integer = WPFServiceLocator.ClearAttachmentCache()
        WPFServiceLocator.NotifyUser($"{fileCount} Dateien aus dem Cache gelöscht", "_ToastNotification")
    End Sub

    Dim _ToggleDevToolsCommand As ICommand = New RelayCommand(AddressOf ToggleDevToolsExecute)

    Public ReadOnly Property ToggleDevToolsCommand As ICommand
        Get
            Return _ToggleDevToolsCommand
        End Get
    End Property

    ''' <summary>
    ''' Acts as a toggle: visible developer tools are hidden at once, otherwise the shared
    ''' authorization dialog opens, and only a successful validation there turns them on.
    ''' </summary>
    Private Sub ToggleDevToolsExecute()
        If ViewDevAuthorization.Instance.ShowDevTools Then
            ViewDevAuthorization.Instance.ToggleOff()
        Else
            WPFServiceLocator.CallDialog(ViewDevAuthorization.Instance, Nothing)
        End If
    End Sub

End Class

End Namespace
