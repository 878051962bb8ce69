' Drives a search text box for a SmartSearchControl and shows the chosen items. SmartSearchField
' gets callbacks from the text box and sends the typed text, with any options, to the control's
' search provider under a token owned by that instance. Results come back either through the
' provider's SearchCompleted event or as a messenger message sent under that token. Both paths
' fill the result popup and give focus back to the text box. Keys move through the results, add
' the selected result to the control, or reset the field. SmartSearchItemsControl raises internal
' events when a bubble's remove command runs or one item is dropped on another, and its listeners
' make the actual change.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports pelnevio.WPFControls
Imports pelnevio.todoService.Common

Public Class SmartSearchField
    Inherits pelnevio.todoService.Common.ViewModel.ViewModelBase
    Implements IAutoFireTextBoxHandler


#Region "Properties"

    ''' <summary>
    ''' Shows a modal yes/no box with the subject's text, then passes Confirmed for Yes and Denied
    ''' for any other answer, so the callback runs exactly once before this returns.
    ''' </summary>
    Public Overrides Sub _GetConfirmation(subject As Object, callback As IConfirmer.ConfirmationCallback)
        If MsgBox(subject.ToString, vbYesNo, "Bitte bestätigen") = MsgBoxResult.Yes Then
            callback.Invoke(IConfirmer.Confirmations.Confirmed)
        Else
            callback.Invoke(IConfirmer.Confirmations.Denied)
        End If
    End Sub

    Public Property WatermarkText As String


    Public Property CurrentText As String

    ''' <summary>
    ''' Must be set before any search, reset or navigation method runs, because they use it without
    ''' checking it; TextBoxSpecialKeyStroke is the exception and does nothing while it is Nothing.
    ''' </summary>
    Public Property SmartSearchControl As SmartSearchControl


    ''' <summary>
    ''' A new GUID is made on the first read and kept afterwards, so the messenger registration and
    ''' every search this instance starts share one token and only get replies addressed to this
    ''' field.
    ''' </summary>
    Protected ReadOnly Property Token As String
        Get
            If (_Token = "") Then
                _Token = System.Guid.NewGuid().ToString
            End If
            Return _Token
        End Get
    End Property

    Private _Token As String

    Private _IsRegistered As Boolean = False

    ''' <summary>
    ''' The last text box reported by the auto-fire callbacks; Reset, SetFocus and searches started
    ''' with Return all act on this box.
    ''' </summary>
    Private _SearchTextBox As TextBox

    Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())

    ''' <summary>
    ''' Subscribes at most once per instance to SearchCompletedEventArgs messages carrying this
    ''' field's Token. It is called before each search so the reply channel exists before the
    ''' provider can answer. The final False tells MVVM Light not to keep this instance alive just
    ''' because it is registered.
    ''' </summary>
    Private Sub Register()
        If _IsRegistered Then Return
        TodoServiceLocator.GetService(Of GalaSoft.MvvmLight.Messaging.IMessenger).Register(Of pelnevio.Common.Utilities.SearchCompletedEventArgs)(Me, Token, AddressOf SearchResultMessageRecieved, False)
        _IsRegistered = True
    End Sub

    ''' <summary>
    ''' The messenger route for results: it fills the popup and then re-enables and focuses the text
    ''' box that was disabled when the search began.
    ''' </summary>
    Private Sub SearchResultMessageRecieved(obj As pelnevio.Common.Utilities.SearchCompletedEventArgs)
        log.Debug("SearchResult Recieved", Nothing)
        Me.SmartSearchControl.UpdateResults(obj)
        SetFocus()
    End Sub

#End Region


#Region "Searching"


    Friend Sub SearchCompletedHandler(sender As Object, e As pelnevio.Common.Utilities.SearchCompletedEventArgs)
        log.Debug("SearchResult Event Triggered", Nothing)
        ' Unhooks itself first, so each AddHandler made when a search starts serves one
        ' completion; without this, handlers would pile up and later completions would update the
        ' results several times.
        RemoveHandler Me.SmartSearchControl.SearchProvider.SearchCompleted, AddressOf SearchCompletedHandler
        Me.SmartSearchControl.UpdateResults(e)
        SetFocus()
    End Sub

    Private Sub TriggerSearch(senderTextBox As TextBox)
        ' Recorded so that _SetFocus can later re-enable and focus this same box.
        _SearchTextBox = senderTextBox
        Register()
        _SearchTextBox.IsEnabled = False ' TextBox enabled and disabled because of automation trigger (control gains focus automatically --> popup opens automatically on getfocus --> 2 popups)
        AddHandler Me.SmartSearchControl.SearchProvider.SearchCompleted, AddressOf SearchCompletedHandler
        Dim options As pelnevio.Common.Utilities.SearchOptionsBase = Nothing
        ' Options attached to the text box through WPFSearchService are parsed into
        ' StringSearchOptions; if the box carries no options, SearchOptions is sent as Nothing.
        Dim optionsString As String = WPFSearchService.GetOptionsString(senderTextBox)
        If optionsString <> "" Then
            options = New pelnevio.Common.Utilities.StringSearchOptions(optionsString)
        End If
        ' The Token goes with the pattern so the provider can address its reply message to this
        ' field's registration.
        Me.SmartSearchControl.SearchProvider.TriggerSearch(New pelnevio.Common.Utilities.SearchPattern With {.UserProvidedSearchText = _SearchTextBox.Text, .SearchOptions = options}, Token)
    End Sub

    ''' <summary>
    ''' Starts a search from code with the same two result routes but no options; the text box is
    ''' not disabled and its text is not changed.
    ''' </summary>
    Public Sub SearchFor(text As String)
        Register()
        AddHandler Me.SmartSearchControl.SearchProvider.SearchCompleted, AddressOf SearchCompletedHandler
        Me.SmartSearchControl.SearchProvider.TriggerSearch(New pelnevio.Common.Utilities.SearchPattern With {.UserProvidedSearchText = text}, Token)
    End Sub

    Public Sub TextBoxAutoFired(sender As Object, e As TextBoxAutoFiredEventArgs) Implements IAutoFireTextBoxHandler.TextBoxAutoFired
        Try
            ' The box is recorded even for the Init notification, so Reset and SetFocus have a
            ' target before any search; only non-Init firings start a search.
            _SearchTextBox = e.TextBox
            If Not e.Init Then
                TriggerSearch(e.TextBox)
            End If
        Catch ex As Exception
            ' A failure to start is logged, and focus is restored, which also re-enables the box
            ' if it was disabled before the failure.
            log.Warn(ex, "Could not start search", Nothing)
            SetFocus()
        End Try
    End Sub

    ''' <summary>
    ''' Expects a text box to have been recorded already; it closes the popup, clears the query and
    ''' returns focus, ready for new input.
    ''' </summary>
    Public Sub Reset()
        Me.SmartSearchControl.ClosePopUp()
        _SearchTextBox.Text = ""
        SetFocus()
    End Sub

    Public Sub TextBoxSpecialKeyStroke(sender As Object, e As AutoFireSpecialKeyEventArgs) Implements IAutoFireTextBoxHandler.TextBoxSpecialKeyStroke
        ' While the popup is open, keys move through or commit results; while it is closed, Tab
        ' moves focus and Return searches; other keys are ignored here.
        If Me.SmartSearchControl IsNot Nothing Then
            With Me.SmartSearchControl
                If ._PopUpSearchResults.IsOpen Then
                    Select Case e.Key
                        Case Key.Escape
                            Reset()
                        Case Key.Tab
                            ' Shift+Tab steps backwards and Tab forwards, wrapping around just
                            ' like the arrow keys.
                            If (e.KeyboardDevice.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
                                PreviousResult()
                            Else
                                NextResult()
                            End If
                        Case Key.Down
                            NextResult()
                        Case Key.Up
                            PreviousResult()
                        Case Key.Return
                            ' Return with nothing selected does nothing; with a selection, the
                            ' result's ResultData goes to AddItem, and Reset then closes the popup
                            ' and clears the text.
                            If ._SearchResultSelection.SelectedItem IsNot Nothing Then
                                .AddItem(CType(._SearchResultSelection.SelectedItem, pelnevio.Common.Utilities.SearchResult).ResultData)
                                Reset()
                            End If
                    End Select
                Else
                    Select Case e.Key
                        Case Key.Tab
                            ' Focus is moved by a traversal request from whatever element has
                            ' focus; here Shift is read from the current state of either physical
                            ' Shift key.
                            Dim focusedElement = TryCast(Keyboard.FocusedElement, UIElement)
                            If focusedElement IsNot Nothing Then
                                If Keyboard.IsKeyDown(Key.LeftShift) Or Keyboard.IsKeyDown(Key.RightShift) Then
                                    focusedElement.MoveFocus(New TraversalRequest(FocusNavigationDirection.Previous))
                                Else
                                    focusedElement.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
                                End If
                            End If
                        Case Key.Return
                            ' Return with the popup closed searches for the current text of the
                            ' recorded box.
                            TriggerSearch(_SearchTextBox)
                    End Select
                End If
            End With
        End If
    End Sub

    Friend Sub SetFocus()
        ' Results may arrive off the UI thread; CheckBeginInvokeOnUI runs the focus change at once
        ' when already on the UI thread and otherwise queues it to the dispatcher.
        GalaSoft.MvvmLight.Threading.DispatcherHelper.CheckBeginInvokeOnUI(Sub() _SetFocus())
    End Sub

    Private Sub _SetFocus()
        Try
            If _SearchTextBox Is Nothing Then Return
            ' Re-enabled before focusing because WPF gives keyboard focus only to enabled
            ' elements; this also undoes the disabling done when the search started.
            _SearchTextBox.IsEnabled = True
            _SearchTextBox.Focusable = True
            Keyboard.Focus(_SearchTextBox)
        Catch ex As Exception
            log.Warn(ex, "Could not set Focus on SearchTextBox", Nothing)
        End Try
    End Sub

    Public Sub New()
        MyBase.New(Nothing)
    End Sub

    ''' <summary>
    ''' Moves the selection down and wraps: with three results, index 2 goes to 0, and no selection
    ''' (-1) also goes to 0; ScrollIntoView keeps the new selection visible.
    ''' </summary>
    Private Sub NextResult()
        With Me.SmartSearchControl
            If ._SearchResultSelection.SelectedIndex < ._SearchResultSelection.Items.Count - 1 Then
                ._SearchResultSelection.SelectedIndex = ._SearchResultSelection.SelectedIndex + 1
            Else
                ._SearchResultSelection.SelectedIndex = 0
            End If
            ._SearchResultSelection.ScrollIntoView(._SearchResultSelection.SelectedItem)
        End With
    End Sub

    ''' <summary>
    ''' Moves the selection up and wraps: with three results, index 0 goes to 2, and no selection
    ''' (-1) also goes to the last item, since -1 is not above 0.
    ''' </summary>
    Private Sub PreviousResult()
        With Me.SmartSearchControl
            If ._SearchResultSelection.SelectedIndex > 0 Then
                ._SearchResultSelection.SelectedIndex = ._SearchResultSelection.SelectedIndex - 1
            Else
                ._SearchResultSelection.SelectedIndex = ._SearchResultSelection.Items.Count - 1
            End If
            ._SearchResultSelection.ScrollIntoView(._SearchResultSelection.SelectedItem)
        End With
    End Sub

#End Region

End Class

''' <summary>
''' a control for showing items that can be removed or swapped via drag
''' </summary>
Public Class SmartSearchItemsControl
    Inherits ItemsControl
    Implements Extensions.IDropTarget

    Sub New()

    End Sub

    Public Shared ReadOnly SmartItemTemplateProperty As DependencyProperty = DependencyProperty.Register("SmartItemTemplate", GetType(DataTemplate), GetType(SmartSearchItemsControl), New PropertyMetadata(Nothing))

    Public Property SmartItemTemplate() As DataTemplate
        Get
            Return CType(GetValue(SmartItemTemplateProperty), DataTemplate)
        End Get
        Set(value As DataTemplate)
            SetValue(SmartItemTemplateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' A read-only property whose value comes only from CoerceLayoutOrientation, which runs again
    ''' each time LayoutIndex changes; its default is Horizontal.
    ''' </summary>
    Private Shared ReadOnly LayoutOrientationPropertyKey As DependencyPropertyKey = DependencyProperty.RegisterReadOnly("LayoutOrientation", GetType(Orientation), GetType(SmartSearchItemsControl), New PropertyMetadata(Orientation.Horizontal, Nothing, New CoerceValueCallback(AddressOf CoerceLayoutOrientation)))

    Public Shared ReadOnly LayoutOrientationProperty As DependencyProperty = LayoutOrientationPropertyKey.DependencyProperty

    Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty = DependencyProperty.Register("IsReadOnly", GetType(Boolean), GetType(SmartSearchItemsControl), New PropertyMetadata(False))

    Public Shared ReadOnly LayoutIndexProperty As DependencyProperty = DependencyProperty.Register("LayoutIndex", GetType(Integer), GetType(SmartSearchItemsControl), New PropertyMetadata(New PropertyChangedCallback(AddressOf LayoutIndexPropertyChanged)))

    Public Shared ReadOnly IsAnimatedProperty As DependencyProperty = DependencyProperty.Register("IsAnimated", GetType(Boolean), GetType(SmartSearchItemsControl), New PropertyMetadata(False))

    Shared Sub New()
        ' Makes WPF look up this class's own default style rather than the ItemsControl style.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(SmartSearchItemsControl), New FrameworkPropertyMetadata(GetType(SmartSearchItemsControl)))
    End Sub

    Public ReadOnly Property LayoutOrientation As Orientation
        Get
            Return CType(GetValue(LayoutOrientationProperty), Orientation)
        End Get
    End Property

    ''' <summary>
    ''' Ignores baseValue: LayoutIndex 0, 1 or any negative value gives Horizontal, and 2 or more
    ''' gives Vertical; for example, LayoutIndex 3 gives Vertical.
    ''' </summary>
    Private Shared Function CoerceLayoutOrientation(d As DependencyObject, baseValue As Object) As Object
        If CInt(d.GetValue(LayoutIndexProperty)) < 2 Then
            Return Orientation.Horizontal
        Else
            Return Orientation.Vertical
        End If
    End Function

    Public Property IsReadOnly As Boolean
        Get
            Return CBool(GetValue(IsReadOnlyProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsReadOnlyProperty, value)
        End Set
    End Property

    Public Property LayoutIndex As Integer
        Get
            Return CInt(GetValue(LayoutIndexProperty))
        End Get
        Set(value As Integer)
            SetValue(LayoutIndexProperty, value)
        End Set
    End Property

    Private Shared Sub LayoutIndexPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Nothing sets LayoutOrientation directly, so coercing it here is the only way it follows
        ' LayoutIndex.
        d.CoerceValue(LayoutOrientationProperty)
    End Sub

    Public Property IsAnimated As Boolean
        Get
            Return CBool(GetValue(IsAnimatedProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsAnimatedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The chosen items, shown as bubbles with BubbleTemplate; each bubble can be removed
    ''' (RemoveItemCommand) or dragged onto another to swap them.
    ''' </summary>
    Public Shared ReadOnly BubbleSourceProperty As DependencyProperty = DependencyProperty.Register("BubbleSource", GetType(IEnumerable), GetType(SmartSearchItemsControl), New PropertyMetadata(Nothing))
    Public Property BubbleSource As IEnumerable
        Get
            Return CType(GetValue(BubbleSourceProperty), IEnumerable)
        End Get
        Set(value As IEnumerable)
            SetValue(BubbleSourceProperty, value)
        End Set
    End Property

    Public Shared ReadOnly BubbleTemplateProperty As DependencyProperty = DependencyProperty.Register("BubbleTemplate", GetType(DataTemplate), GetType(SmartSearchItemsControl), New PropertyMetadata(Nothing))
    Public Property BubbleTemplate As DataTemplate
        Get
            Return CType(GetValue(BubbleTemplateProperty), DataTemplate)
        End Get
        Set(value As DataTemplate)
            SetValue(BubbleTemplateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The controls shown after the bubbles: the search field of the owning SmartSearchControl.
    ''' </summary>
    Public Shared ReadOnly InsideControlsProperty As DependencyProperty = DependencyProperty.Register("InsideControls", GetType(IEnumerable), GetType(SmartSearchItemsControl), New PropertyMetadata(Nothing))
    Public Property InsideControls As IEnumerable
        Get
            Return CType(GetValue(InsideControlsProperty), IEnumerable)
        End Get
        Set(value As IEnumerable)
            SetValue(InsideControlsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MaxDepthProperty As DependencyProperty = DependencyProperty.Register("MaxDepth", GetType(Integer), GetType(SmartSearchItemsControl), New PropertyMetadata(0))
    Public Property MaxDepth As Integer
        Get
            Return CInt(GetValue(MaxDepthProperty))
        End Get
        Set(value As Integer)
            SetValue(MaxDepthProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MinDepthProperty As DependencyProperty = DependencyProperty.Register("MinDepth", GetType(Integer), GetType(SmartSearchItemsControl), New PropertyMetadata(0))
    Public Property MinDepth As Integer
        Get
            Return CInt(GetValue(MinDepthProperty))
        End Get
        Set(value As Integer)
            SetValue(MinDepthProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Registered by SmartSearchControl with this class as its owner.
    ''' </summary>
    Public Shared ReadOnly ConfirmDeletionProperty As DependencyProperty = SmartSearchControl.ConfirmDeletionProperty
    Public Property ConfirmDeletion As Boolean
        Get
            Return CBool(GetValue(ConfirmDeletionProperty))
        End Get
        Set(value As Boolean)
            SetValue(ConfirmDeletionProperty, value)
        End Set
    End Property

    Private _RemoveItemCommand As GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of Object)

    Public ReadOnly Property RemoveItemCommand As ICommand
        Get
            ' Created on first read and then reused; CanExecute is false while IsReadOnly, so
            ' bound remove buttons disable. The final False is RelayCommand's keepTargetAlive
            ' flag.
            If _RemoveItemCommand Is Nothing Then
                _RemoveItemCommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of Object)(AddressOf RemoveItemExecute, AddressOf RemoveItemCanExecute, False)
            End If
            Return _RemoveItemCommand
        End Get
    End Property

    Public ReadOnly Property DropAdornerType As Type Implements Extensions.IDropTarget.DropAdornerType
        Get
            Return GetType(Extensions.FillAdorner)
        End Get
    End Property

    Private Function RemoveItemCanExecute(parameter As Object) As Boolean
        Return Not IsReadOnly
    End Function

    Private Sub RemoveItemExecute(parameter As Object)
        ' Removes nothing itself: it raises ItemRemoved with the command parameter as ItemData,
        ' and the handler does the removal.
        Dim args As New RemoveItemEventArgs With {.ItemData = parameter}
        RaiseEvent ItemRemoved(Me, args)
    End Sub

    Private Sub DragOver(DropInfo As Extensions.DropInfo) Implements Extensions.IDropTarget.DragOver
        ' Every drag over the control is offered as a move, whatever data it carries.
        DropInfo.Effects = DragDropEffects.Move
    End Sub

    Private Sub Drop(DropInfo As Extensions.DropInfo) Implements Extensions.IDropTarget.Drop
        Try
            ' The dragged data is the source and the DataContext of the element it lands on is the
            ' target, so items swap by data, not by position. A visual target that is not a
            ' FrameworkElement, or any exception from a handler, ends the drop without a swap.
            Dim args As New SwapItemsEventArgs With {.SourceData = DropInfo.DragInfo.Data, .TargetData = CType(DropInfo.VisualTarget, FrameworkElement).DataContext}
            RaiseEvent ItemSwapped(Me, args)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Internal events; listeners in the same assembly apply the actual removal or swap.
    ''' </summary>
    Friend Event ItemRemoved(sender As Object, e As RemoveItemEventArgs)

    Friend Event ItemSwapped(sender As Object, e As SwapItemsEventArgs)

    Friend Class RemoveItemEventArgs
        Inherits EventArgs

        Friend ItemData As Object
    End Class

    Friend Class SwapItemsEventArgs
        Inherits EventArgs

        Friend TargetData As Object
        Friend SourceData As Object
    End Class

End Class
