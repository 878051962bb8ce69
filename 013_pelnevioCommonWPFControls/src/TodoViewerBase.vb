' Provides a WPF control base that shows a set of PaneWrapper panes, tracks the selected one and
' offers commands to select, fullscreen and close panes. Selection changes reach the overridable
' OnSelectedViewChanged either from the SelectedView property callback or directly from
' SelectThisViewCommand. The fullscreen and close commands first await an overridable hook,
' OnFullscreen or OnClose, and act only when it returns True. Derived classes change behaviour by
' overriding these three hooks.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.Logging

Public MustInherit Class TodoViewerBase
    Inherits Control
    ''' <summary>
    ''' Shared by all instances because the static property callback also logs through it.
    ''' </summary>
    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    ''' <summary>
    ''' Defaults to False. In this class only the fullscreen command sets it, and only ever to True.
    ''' </summary>
    Public Shared ReadOnly IsFullScreenProperty As DependencyProperty = DependencyProperty.Register("IsFullScreen", GetType(Boolean), GetType(TodoViewerBase),
                        New PropertyMetadata(False))
    ''' <summary>
    ''' Registered as Object although the wrapper property is typed PaneWrapper. The callback
    ''' converts the new value when it passes it to the hook.
    ''' </summary>
    Public Shared ReadOnly SelectedViewProperty As DependencyProperty = DependencyProperty.Register("SelectedView", GetType(Object), GetType(TodoViewerBase),
                        New PropertyMetadata(New PropertyChangedCallback(AddressOf SelectedViewChanged)))

    Public Shared ReadOnly HeaderTemplateProperty As DependencyProperty = DependencyProperty.Register("HeaderTemplate", GetType(DataTemplate), GetType(TodoViewerBase),
                        New PropertyMetadata(Nothing))
    Public Property IsFullScreen As Boolean
        Get
            Return GetValue(IsFullScreenProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsFullScreenProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Calls the hook directly without assigning SelectedView, so the property keeps its previous
    ''' value. A Nothing argument is passed through unfiltered, unlike in the property callback.
    ''' </summary>
    Private ReadOnly _SelectThisViewCommand As New RelayCommand(Of PaneWrapper)(Sub(item As PaneWrapper)
                                                                                    OnSelectedViewChanged(item)
                                                                                End Sub)

    Public ReadOnly Property SelectThisViewCommand As RelayCommand(Of PaneWrapper)
        Get
            Return _SelectThisViewCommand
        End Get
    End Property

    Public Property SelectedView As PaneWrapper
        Get
            Return GetValue(SelectedViewProperty)
        End Get
        Set(ByVal value As PaneWrapper)
            SetValue(SelectedViewProperty, value)
        End Set
    End Property

    Private Shared Sub SelectedViewChanged(ByVal d As DependencyObject,
                                           ByVal e As DependencyPropertyChangedEventArgs)
        Try

            ' Clearing the selection does not call the hook. Any exception from an override, or
            ' from converting a value that is not a PaneWrapper, is logged as a warning instead of
            ' propagating into the property system.
            If Not e.NewValue Is Nothing Then
                CType(d, TodoViewerBase).OnSelectedViewChanged(e.NewValue)
            End If
        Catch ex As Exception
            log.Warn(ex, "While changing selected Item")
        End Try
    End Sub

    ''' <summary>
    ''' The default does nothing beyond a debug log entry. Overrides receive either the new
    ''' selection or the command argument.
    ''' </summary>
    Protected Overridable Sub OnSelectedViewChanged(item As PaneWrapper)
        log.Debug("Was hier los")
    End Sub

    Public Property HeaderTemplate As DataTemplate
        Get
            Return GetValue(HeaderTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(HeaderTemplateProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ViewedContentTemplateSelectorProperty As DependencyProperty = DependencyProperty.Register("ViewedContentTemplateSelector", GetType(DataTemplateSelector), GetType(TodoViewerBase),
                    New PropertyMetadata(Nothing))

    Public Property ViewedContentTemplateSelector As DataTemplateSelector
        Get
            Return GetValue(ViewedContentTemplateSelectorProperty)
        End Get
        Set(ByVal value As DataTemplateSelector)
            SetValue(ViewedContentTemplateSelectorProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ViewedContentTemplateProperty As DependencyProperty = DependencyProperty.Register("ViewedContentTemplate", GetType(DataTemplate), GetType(TodoViewerBase),
                        New PropertyMetadata(Nothing))
    ''' <summary>
    ''' Defaults to Nothing, so a collection must be assigned before IsOpened or the close command
    ''' uses it.
    ''' </summary>
    Public Shared ReadOnly OpenedViewsProperty As DependencyProperty = DependencyProperty.Register("OpenedViews", GetType(ObservableCollection(Of PaneWrapper)), GetType(TodoViewerBase),
                        New PropertyMetadata(Nothing))
    Public Property ViewedContentTemplate As DataTemplate
        Get
            Return GetValue(ViewedContentTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(ViewedContentTemplateProperty, value)
        End Set
    End Property

    Public Property OpenedViews As ObservableCollection(Of PaneWrapper)
        Get
            Return GetValue(OpenedViewsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of PaneWrapper))
            SetValue(OpenedViewsProperty, value)
        End Set
    End Property

    Private ReadOnly _CloseCommand As New RelayCommand(Of PaneWrapper)(AddressOf CloseCommandExecute)

    Public ReadOnly Property CloseCommand As RelayCommand(Of PaneWrapper)
        Get
            Return _CloseCommand
        End Get
    End Property

    Private ReadOnly _FullscreenCommand As New RelayCommand(Of PaneWrapper)(AddressOf FullscreenCommandExecute)

    Public ReadOnly Property FullscreenCommand As RelayCommand(Of PaneWrapper)
        Get
            Return _FullscreenCommand
        End Get
    End Property


    Private Async Sub FullscreenCommandExecute(obj As PaneWrapper)
        ' Selecting first means the selection hook runs even if OnFullscreen then declines, which
        ' leaves the pane selected but not fullscreen.
        SelectedView = obj
        If Await OnFullscreen(obj) Then
            IsFullScreen = True
        End If
    End Sub

    Protected Overridable Function OnFullscreen(obj As PaneWrapper) As Task(Of Boolean)
        Return Task.FromResult(True)
    End Function

    ''' <summary>
    ''' By default the pane's view model decides, so that pane's ViewModel must be set.
    ''' </summary>
    Protected Overridable Function OnClose(obj As PaneWrapper) As Task(Of Boolean)
            Return obj.ViewModel.CanCloseAsync()
    End Function

    Friend Function IsOpened(item As PaneWrapper) As Boolean
        For Each OpenItem In Me.OpenedViews
            ' Matches by view model ID rather than by wrapper reference. A second wrapper around a
            ' view model whose ID equals one already listed counts as opened. The scan is linear
            ' in the number of open views.
            If item.ViewModel.ID = OpenItem.ViewModel.ID Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Runs as Async Sub, so the command returns before OnClose completes. Removal happens only
    ''' once OnClose completes with True.
    ''' </summary>
    Private Async Sub CloseCommandExecute(obj As PaneWrapper)
        Dim removeMe As Boolean = Await OnClose(obj)
        If removeMe Then
            Try
                ' Remove returns False without error when obj is not in the collection. The Try
                ' only guards exceptions thrown during removal, such as those from collection
                ' change handlers.
                OpenedViews.Remove(obj)
            Catch ex As Exception
                log.Warn(ex, "Error when removing View")
            End Try
        End If
    End Sub

End Class
