' Attached properties that make a TextBox call a handler once typing pauses. Setting Handler
' builds a KeyStrokeHandler and stores it in the internal KeyHandler property; building it unhooks
' any earlier one. It then registers any CatchKeys already set and fires once with Init true. Each
' KeyUp of an ordinary key restarts a DispatcherTimer of Delay milliseconds, and the tick fires
' only if the text is at least MinLength long. Caught special keys are swallowed in PreviewKeyDown
' and passed to the handler, which may replace the text or fire at once. CatchKeys and Handler may
' be set in either order, because each change callback applies the other's value.
Imports pelnevio.Common.Logging
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class AutoFireTextBox

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    ''' <summary>
    ''' Stored as CollectionBase. SetCatchKeys copies the given List(Of Key) into a KeyList, and the
    ''' change callback enumerates the stored value as keys.
    ''' </summary>
    Public Shared ReadOnly CatchKeysProperty As DependencyProperty = DependencyProperty.RegisterAttached("CatchKeys", GetType(CollectionBase), GetType(AutoFireTextBox), New PropertyMetadata(AddressOf CatchKeysPropertyChanged))
    ''' <summary>
    ''' Holds the active KeyStrokeHandler for each element, so that a later Handler change can find
    ''' and unhook it.
    ''' </summary>
    Friend Shared ReadOnly KeyHandlerProperty As DependencyProperty = DependencyProperty.RegisterAttached("KeyHandler", GetType(KeyStrokeHandler), GetType(AutoFireTextBox), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Default of 3 characters, read by the handler at each timer tick.
    ''' </summary>
    Public Shared ReadOnly MinLengthProperty As DependencyProperty = DependencyProperty.RegisterAttached("MinLength", GetType(Integer), GetType(AutoFireTextBox), New PropertyMetadata(3))
    ''' <summary>
    ''' Default of 500 milliseconds, read each time a new timer is built.
    ''' </summary>
    Public Shared ReadOnly DelayProperty As DependencyProperty = DependencyProperty.RegisterAttached("Delay", GetType(Integer), GetType(AutoFireTextBox), New PropertyMetadata(500))
    Public Shared ReadOnly HandlerProperty As DependencyProperty = DependencyProperty.RegisterAttached("Handler", GetType(IAutoFireTextBoxHandler), GetType(AutoFireTextBox), New PropertyMetadata(AddressOf HandlerChanged))
    Public Shared Function GetCatchKeys(element As DependencyObject) As CollectionBase
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If
        Return element.GetValue(CatchKeysProperty)
    End Function

    ''' <summary>
    ''' Nothing clears the value. Otherwise the keys are copied into a new KeyList, so later changes
    ''' to the caller's list are not seen.
    ''' </summary>
    Public Shared Sub SetCatchKeys(element As DependencyObject, value As List(Of Key))
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(CatchKeysProperty, If(value Is Nothing, Nothing, New KeyList(value)))
    End Sub

    Private Class KeyList
        Inherits CollectionBase
        Public Sub New(keys As IEnumerable(Of Key))
            For Each k As Key In keys
                List.Add(k)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Only adds the new keys to an existing handler. Keys from an earlier value stay caught, and a
    ''' Nothing value changes nothing.
    ''' </summary>
    Private Shared Sub CatchKeysPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not (e.NewValue Is Nothing) Then
            For Each k As Key In DirectCast(e.NewValue, CollectionBase)
                TrySetCatcher(d, k)
            Next
        End If
    End Sub

    Friend Shared Function GetKeyHandler(element As DependencyObject) As KeyStrokeHandler
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If
        Return element.GetValue(KeyHandlerProperty)
    End Function

    Friend Shared Sub SetKeyHandler(element As DependencyObject, value As KeyStrokeHandler)
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(KeyHandlerProperty, value)
    End Sub

    ''' <summary>
    ''' Does nothing until a Handler is set. HandlerChanged then picks up the stored CatchKeys
    ''' itself.
    ''' </summary>
    Friend Shared Sub TrySetCatcher(d As DependencyObject, k As System.Windows.Input.Key)
        If Not (d.GetValue(KeyHandlerProperty) Is Nothing) Then
            CType(d.GetValue(KeyHandlerProperty), KeyStrokeHandler).CatchSpecialKey(k)
        End If

    End Sub

    Public Shared Function GetMinLength(element As DependencyObject) As Integer
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If
        Return element.GetValue(MinLengthProperty)
    End Function

    Public Shared Sub SetMinLength(element As DependencyObject, value As Integer)
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(MinLengthProperty, value)
    End Sub

    Public Shared Function GetDelay(element As DependencyObject) As Integer
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If
        Return element.GetValue(DelayProperty)
    End Function

    Public Shared Sub SetDelay(element As DependencyObject, value As Integer)
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(DelayProperty, value)
    End Sub

    Public Shared Function GetHandler(element As DependencyObject) As IAutoFireTextBoxHandler
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If
        Return element.GetValue(HandlerProperty)
    End Function

    Public Shared Sub SetHandler(element As DependencyObject, value As IAutoFireTextBoxHandler)
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(HandlerProperty, value)
    End Sub

    ''' <summary>
    ''' The element is passed where a TextBox is expected, so it must be a TextBox.
    ''' </summary>
    Private Shared Sub HandlerChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Built before the null check on purpose: the constructor unhooks the previous handler, so
        ' clearing Handler still detaches the old listeners.
        Dim keyHandler As New KeyStrokeHandler(d, e.NewValue)

        If e.NewValue Is Nothing Then
            d.SetValue(KeyHandlerProperty, Nothing)
            Return
        End If

        ' Applies keys that were set before the handler existed.
        If Not (d.GetValue(CatchKeysProperty) Is Nothing) Then
            For Each k As Key In DirectCast(d.GetValue(CatchKeysProperty), CollectionBase)
                keyHandler.CatchSpecialKey(k)
            Next
        End If

        d.SetValue(KeyHandlerProperty, keyHandler)
        ' Initial fire with Init true, so the handler can tell setup apart from user input.
        keyHandler.FireNow(True)
    End Sub

    ''' <summary>
    ''' Owns the timer and event hooks for one TextBox and forwards fires and special keys to one
    ''' IAutoFireTextBoxHandler.
    ''' </summary>
    Friend Class KeyStrokeHandler

        Private _AutoFireHandler As IAutoFireTextBoxHandler
        Public WatchedTextBox As System.Windows.Controls.TextBox
        Private _DelayTimer As DispatcherTimer
        Private _WatchedKeys As New HashSet(Of Key)

        ''' <summary>
        ''' Created lazily and reads Delay at creation. CancelDelayTimer discards the instance, so
        ''' each restart picks up the current Delay value.
        ''' </summary>
        Private ReadOnly Property DelayTimer() As DispatcherTimer
            Get

                If (_DelayTimer Is Nothing) Then
                    _DelayTimer = New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(Me.Delay)}
                    AddHandler _DelayTimer.Tick, AddressOf DelayTimerElapsed
                End If

                Return _DelayTimer
            End Get
        End Property

        ''' <summary>
        ''' Stops the timer first, so it fires only once per pause. Example with MinLength 3: text
        ''' "ab" does not fire, "abc" does. Len of Nothing is 0.
        ''' </summary>
        Private Sub DelayTimerElapsed(sender As Object, e As EventArgs)
            CancelDelayTimer()
            If Len(WatchedTextBox.Text) >= MinLength Then
                FireNow()
            End If

        End Sub

        ''' <summary>
        ''' Called by the timer, by special keys and once at setup. Init is true only for the setup
        ''' call.
        ''' </summary>
        Public Sub FireNow(Optional init As Boolean = False)
            _AutoFireHandler.TextBoxAutoFired(Me, New TextBoxAutoFiredEventArgs With {.TextBox = Me.WatchedTextBox, .Init = init})
        End Sub

        Private ReadOnly Property MinLength As Integer
            Get
                Return WatchedTextBox.GetValue(MinLengthProperty)
            End Get
        End Property

        Private ReadOnly Property Delay As Integer
            Get
                Return WatchedTextBox.GetValue(DelayProperty)
            End Get
        End Property

        ''' <summary>
        ''' Removes the Tick hook and drops the instance, so a stopped timer can never tick into
        ''' this handler again.
        ''' </summary>
        Private Sub CancelDelayTimer()
            log.Trace("Stopping AutoFireTextBox Timer")

            If Not (_DelayTimer) Is Nothing Then
                RemoveHandler _DelayTimer.Tick, AddressOf DelayTimerElapsed
                _DelayTimer.Stop()
                _DelayTimer = Nothing
            End If
        End Sub

        Public Sub New(WatchedTextBox As System.Windows.Controls.TextBox, AutoFireHandler As IAutoFireTextBoxHandler)
            ' The previous handler is read from the TextBox itself, so two handlers never listen
            ' to the same box.
            Dim previous As KeyStrokeHandler = CType(WatchedTextBox.GetValue(KeyHandlerProperty), KeyStrokeHandler)
            If previous IsNot Nothing Then previous.Unhook()
            _AutoFireHandler = AutoFireHandler
            Me.WatchedTextBox = WatchedTextBox
            ' KeyUp is watched whenever a handler is set, but PreviewKeyDown only once a special key is registered.
            If AutoFireHandler IsNot Nothing Then AddHandler WatchedTextBox.KeyUp, AddressOf KeyUpHandlerFunc
        End Sub

        Private Sub Unhook()
            CancelDelayTimer()
            RemoveHandler WatchedTextBox.KeyUp, AddressOf KeyUpHandlerFunc
            RemoveHandler WatchedTextBox.PreviewKeyDown, AddressOf PreviewKeyDownHandler
        End Sub

        ''' <summary>
        ''' PreviewKeyDown is hooked only when the first key is added. Later keys, and duplicates
        ''' the HashSet ignores, do not hook it again.
        ''' </summary>
        Public Sub CatchSpecialKey(KeyToWatch As System.Windows.Input.Key)
            If Me.WatchedKeys.Count = 0 Then AddHandler WatchedTextBox.PreviewKeyDown, AddressOf PreviewKeyDownHandler
            Me.WatchedKeys.Add(KeyToWatch)
        End Sub

        Private ReadOnly Property WatchedKeys As HashSet(Of Key)
            Get
                Return _WatchedKeys
            End Get
        End Property

        ''' <summary>
        ''' A tunnelling event, so setting Handled stops the TextBox from acting on the key, for
        ''' example typing a newline. The text is captured before the handler runs so that any
        ''' change can be detected.
        ''' </summary>
        Private Sub PreviewKeyDownHandler(sender As Object, e As KeyEventArgs)
            Dim originalText As String = WatchedTextBox.Text
            If WatchedKeys.Contains(e.Key) Then
                ' A special key cancels a pending delayed fire, so the handler's result replaces
                ' it.
                CancelDelayTimer()

                e.Handled = True

                Dim se As AutoFireSpecialKeyEventArgs = New AutoFireSpecialKeyEventArgs(
                    e.KeyboardDevice, e.InputSource, e.Timestamp, e.Key) With {.NewText = originalText}

                _AutoFireHandler.TextBoxSpecialKeyStroke(Me, se)

                With se
                    ' The Text property is assigned only when the handler changed NewText.
                    ' Assigning it raises no KeyUp, so the timer is not restarted.
                    If .NewText <> originalText Then WatchedTextBox.Text = .NewText

                    ' Fires only when the handler set FireNow to true.
                    If Not .FireNow = False Then
                        FireNow()
                    End If
                End With
            End If
        End Sub

        ''' <summary>
        ''' Every KeyUp cancels the timer, so only the last release counts. With Delay 500, releases
        ''' at 0 and 300 ms give one fire at 800 ms.
        ''' </summary>
        Private Sub KeyUpHandlerFunc(sender As Object, e As KeyEventArgs)
            CancelDelayTimer()
            ' KeyUp of a special key still cancels the timer but never restarts it.
            If Not WatchedKeys.Contains(e.Key) Then
                log.Trace("Starting AutoFireTextBox Timer with " & e.Key.ToString())

                DelayTimer.Start()
            End If
        End Sub
    End Class
End Class
