' Defines attached properties that add behaviour to WPF elements from XAML: dropping repeated
' mouse clicks, scrolling a fixed number of lines per wheel event, mapping a ControlVisibility
' value onto Visibility, and giving panel children descending z-indexes. Most properties are
' registered against Behavior with a changed callback that wires or unwires an event handler on
' the target. WPF runs that callback only when the effective value changes, so a behaviour starts
' once a value different from the current one is set. Every Get and Set accessor rejects a null
' element and otherwise reads or writes the value on that element. Three properties at the end
' only carry values and have no callback.
Imports System.Windows
Imports System.Windows.Controls
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities

Namespace Extensions


Public Class Behavior

    ''' <summary>
    ''' Shared by all elements using these behaviours; only the DisableDoubleClick callback writes
    ''' to it, when wiring fails.
    ''' </summary>
    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

#Region "DisableDoubleClick"

    ''' <summary>
    ''' No default is given, so the Boolean default False applies and the callback first runs when
    ''' an element sets it to True.
    ''' </summary>
    Public Shared ReadOnly DisableDoubleClickProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("DisableDoubleClick", GetType(Boolean), GetType(Behavior),
        New PropertyMetadata(AddressOf OnDisableDoubleClickChanged))

    Public Shared Function GetDisableDoubleClick(ByVal element As DependencyObject) As Boolean
        If (element Is Nothing) Then Throw New ArgumentNullException("element")
        Return CBool(element.GetValue(DisableDoubleClickProperty))
    End Function

    Public Shared Sub SetDisableDoubleClick(ByVal element As DependencyObject, ByVal value As Boolean)
        If (element Is Nothing) Then Throw New ArgumentNullException("element")
        element.SetValue(DisableDoubleClickProperty, value)
    End Sub

    ''' <summary>
    ''' The cast to Control throws for elements that are not Controls. The Catch turns that into a
    ''' logged warning, so the exception does not escape from SetValue.
    ''' </summary>
    Private Shared Sub OnDisableDoubleClickChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

            Dim ctrl As Control = CType(d, Control)

            If CBool(e.NewValue) Then

                ' The handler is attached when the value turns True and removed when it turns False.
                AddHandler ctrl.PreviewMouseDown, AddressOf OnDisableDoubleClickMouseDown
            Else
                ' RemoveHandler with a delegate that was never added does nothing, so setting
                ' False first is harmless.
                RemoveHandler ctrl.PreviewMouseDown, AddressOf OnDisableDoubleClickMouseDown
            End If
        Catch ex As Exception
            log.Warn(ex, "Could not attach DisableDoubleClick Behavior", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' PreviewMouseDown tunnels, so this runs before the control's own mouse-down handling.
    ''' ClickCount is 1 for a single press and rises on rapid repeats: a double click raises
    ''' ClickCount 1 and then 2, and only the second is swallowed, so the first click still goes
    ''' through.
    ''' </summary>
    Private Shared Sub OnDisableDoubleClickMouseDown(ByVal s As Object, ByVal a As System.Windows.Input.MouseButtonEventArgs)
        If a.ClickCount > 1 Then
            a.Handled = True
        End If
    End Sub

#End Region

#Region "ScrollLines"

    ''' <summary>
    ''' Lines scrolled per wheel event when Shift is not the only modifier held; default 3.
    ''' </summary>
    Public Shared ReadOnly ScrollLinesProperty As DependencyProperty =
                    DependencyProperty.RegisterAttached("ScrollLines", GetType(Integer), GetType(Behavior),
                    New PropertyMetadata(3, AddressOf OnScrollLinesChanged))

    ''' <summary>
    ''' Lines scrolled per wheel event while only Shift is held; default 7. Both properties share
    ''' OnScrollLinesChanged, so setting either one wires the wheel handler.
    ''' </summary>
    Public Shared ReadOnly ScrollLinesShiftProperty As DependencyProperty =
                DependencyProperty.RegisterAttached("ScrollLinesShift", GetType(Integer), GetType(Behavior),
                New PropertyMetadata(7, AddressOf OnScrollLinesChanged))

    Public Shared Function GetScrollLines(ByVal element As DependencyObject) As Integer
        If (element Is Nothing) Then Throw New ArgumentNullException("element")
        Return CInt(element.GetValue(ScrollLinesProperty))
    End Function

    Public Shared Sub SetScrollLines(ByVal element As DependencyObject, ByVal value As Integer)
        If (element Is Nothing) Then Throw New ArgumentNullException("element")
        element.SetValue(ScrollLinesProperty, value)
    End Sub

    Public Shared Function GetScrollLinesShift(ByVal element As DependencyObject) As Integer
        If (element Is Nothing) Then Throw New ArgumentNullException("element")
        Return CInt(element.GetValue(ScrollLinesShiftProperty))
    End Function

    Public Shared Sub SetScrollLinesShift(ByVal element As DependencyObject, ByVal value As Integer)
        If (element Is Nothing) Then Throw New ArgumentNullException("element")
        element.SetValue(ScrollLinesShiftProperty, value)
    End Sub

    ''' <summary>
    ''' Uses the element itself when it is a ScrollViewer. Otherwise it returns what
    ''' ControlExtensions.GetChildOfType finds for the element, and the wheel handler treats Nothing
    ''' as no viewer found.
    ''' </summary>
    Private Shared Function GetScrollViewer(ByVal d As DependencyObject) As ScrollViewer

        If TypeOf d Is ScrollViewer Then
            Return CType(d, ScrollViewer)
        End If

        Return ControlExtensions.GetChildOfType(Of ScrollViewer)(d)

    End Function

    ''' <summary>
    ''' The line counts are not captured here. The handler reads them from the element at each wheel
    ''' event, so later changes take effect without re-wiring.
    ''' </summary>
    Private Shared Sub OnScrollLinesChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim ctrl As UIElement = CType(d, UIElement)
        AddHandler ctrl.PreviewMouseWheel, AddressOf OnPreviewMouseWheelScrolled
    End Sub

    ''' <summary>
    ''' Shift+Ctrl does not equal Shift, so it falls back to ScrollLines. Only the sign of Delta
    ''' matters: Delta -120 with ScrollLines 3 gives three LineDown calls, and Delta 240 gives three
    ''' LineUp calls. The magnitude is ignored. Marking the event handled keeps the ScrollViewer's
    ''' own wheel scrolling from adding to these lines.
    ''' </summary>
    Private Shared Sub OnPreviewMouseWheelScrolled(ByVal sender As Object, ByVal e As System.Windows.Input.MouseWheelEventArgs)

        Dim depobj As DependencyObject = CType(sender, DependencyObject)

        Dim scrollLines As Integer
        If System.Windows.Input.Keyboard.Modifiers = Input.ModifierKeys.Shift Then
            scrollLines = CInt(depobj.GetValue(ScrollLinesShiftProperty))
        Else
            scrollLines = CInt(depobj.GetValue(ScrollLinesProperty))
        End If

        Dim sv As ScrollViewer = GetScrollViewer(depobj)

        If sv IsNot Nothing Then

            With sv
                ' A count of 0 or less runs no iterations, but the event is still marked handled,
                ' so the wheel then scrolls nothing.
                For i As Integer = 1 To scrollLines
                    If e.Delta < 0 Then .LineDown() Else .LineUp()
                Next

            End With

            e.Handled = True
        Else
            ' This is thrown from inside the input event, so an element using this property must
            ' be a ScrollViewer or have one that GetScrollViewer can find.
            Throw New FrameworkException("Could not find Scrollviewer")
        End If

    End Sub

#End Region

#Region "ControlVisibility"

    ''' <summary>
    ''' The default Full matches Visible, so the callback first runs when another value is set.
    ''' </summary>
    Public Shared ReadOnly ControlVisibilityProperty As DependencyProperty =
                    DependencyProperty.RegisterAttached("ControlVisibility", GetType(ControlVisibility), GetType(Behavior),
                    New PropertyMetadata(ControlVisibility.Full, AddressOf ControlVisibilityChanged))

    Public Shared Function GetControlVisibility(ByVal element As DependencyObject) As ControlVisibility
        If (element Is Nothing) Then Throw New ArgumentNullException("element")
        Return CType(element.GetValue(ControlVisibilityProperty), ControlVisibility)
    End Function

    Public Shared Sub SetControlVisibility(ByVal element As DependencyObject, ByVal value As ControlVisibility)
        If (element Is Nothing) Then Throw New ArgumentNullException("element")
        element.SetValue(ControlVisibilityProperty, value)
    End Sub

    ''' <summary>
    ''' Full maps to Visible, and every other ControlVisibility value maps to Hidden. Hidden keeps
    ''' the element's layout space instead of collapsing it. The cast requires d to be a
    ''' FrameworkElement.
    ''' </summary>
    Private Shared Sub ControlVisibilityChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If CType(e.NewValue, ControlVisibility) = ControlVisibility.Full Then
            CType(d, FrameworkElement).Visibility = Visibility.Visible
        Else
            CType(d, FrameworkElement).Visibility = Visibility.Hidden
        End If
    End Sub

#End Region

#Region "Invert ZOrder"

    ''' <summary>
    ''' Default False. Setting True on a Panel makes it reorder its children's z-indexes.
    ''' </summary>
    Public Shared ReadOnly InvertZOrderProperty As DependencyProperty =
                    DependencyProperty.RegisterAttached("InvertZOrder", GetType(Boolean), GetType(Behavior),
                    New PropertyMetadata(False, AddressOf RegisterLayoutChanged))

    Public Shared Function GetInvertZOrder(ByVal element As DependencyObject) As Boolean
        If (element Is Nothing) Then Throw New ArgumentNullException("element")
        Return CBool(element.GetValue(InvertZOrderProperty))
    End Function

    Public Shared Sub SetInvertZOrder(ByVal element As DependencyObject, ByVal value As Boolean)
        If (element Is Nothing) Then Throw New ArgumentNullException("element")
        element.SetValue(InvertZOrderProperty, value)
    End Sub

    ''' <summary>
    ''' Only Panels are wired; on other elements the value is stored but has no effect. Because this
    ''' hooks SizeChanged, the order is applied when the panel is first sized and on each resize.
    ''' Children added without a size change keep their old ZIndex until then.
    ''' </summary>
    Private Shared Sub RegisterLayoutChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim sender As Panel = TryCast(d, Panel)
        If sender IsNot Nothing Then
            If CBool(e.NewValue) Then
                AddHandler sender.SizeChanged, AddressOf OnLayoutChanged
            Else
                RemoveHandler sender.SizeChanged, AddressOf OnLayoutChanged
            End If
        End If

    End Sub

    ''' <summary>
    ''' Assigns ZIndex 0, -1, -2 and so on in Children order, so earlier children draw above later
    ''' ones. For example, three children get 0, -1 and -2, and the first is on top.
    ''' </summary>
    Private Shared Sub OnLayoutChanged(ByVal sender As Object, ByVal e As EventArgs)
        If sender Is Nothing Then Return
        Dim pnl As Panel = TryCast(sender, Panel)
        If pnl Is Nothing Then Return
        Dim i As Integer = 0

        For Each item As UIElement In pnl.Children
            item.SetValue(Panel.ZIndexProperty, i)
            i -= 1
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Plain attached flag with default False and no changed callback.
    ''' </summary>
    Public Shared ReadOnly ShowDebugInfoProperty As DependencyProperty =
                    DependencyProperty.RegisterAttached("ShowDebugInfo", GetType(Boolean), GetType(Behavior),
                    New PropertyMetadata(False))

    Public Shared Function GetShowDebugInfo(ByVal element As DependencyObject) As Boolean
        If (element Is Nothing) Then Throw New ArgumentNullException("element")
        Return CBool(element.GetValue(ShowDebugInfoProperty))
    End Function

    Public Shared Sub SetShowDebugInfo(ByVal element As DependencyObject, ByVal value As Boolean)
        If (element Is Nothing) Then Throw New ArgumentNullException("element")
        element.SetValue(ShowDebugInfoProperty, value)
    End Sub

    ''' <summary>
    ''' Attached Date value with no changed callback.
    ''' </summary>
    Public Shared ReadOnly BeginDateProperty As DependencyProperty =
                    DependencyProperty.RegisterAttached("BeginDate", GetType(Date), GetType(Behavior),
                    New PropertyMetadata(Nothing))

    Public Shared Function GetBeginDate(ByVal element As DependencyObject) As Date
        If (element Is Nothing) Then Throw New ArgumentNullException("element")
        Return CDate(element.GetValue(BeginDateProperty))
    End Function

    Public Shared Sub SetBeginDate(ByVal element As DependencyObject, ByVal value As Date)
        If (element Is Nothing) Then Throw New ArgumentNullException("element")
        element.SetValue(BeginDateProperty, value)
    End Sub

    ''' <summary>
    ''' Metadata without a default, so the Date type's default value applies.
    ''' </summary>
    Public Shared ReadOnly EndDateProperty As DependencyProperty =
                    DependencyProperty.RegisterAttached("EndDate", GetType(Date), GetType(Behavior),
                    New PropertyMetadata())

    Public Shared Function GetEndDate(ByVal element As DependencyObject) As Date
        If (element Is Nothing) Then Throw New ArgumentNullException("element")
        Return CDate(element.GetValue(EndDateProperty))
    End Function

    Public Shared Sub SetEndDate(ByVal element As DependencyObject, ByVal value As Date)
        If (element Is Nothing) Then Throw New ArgumentNullException("element")
        element.SetValue(EndDateProperty, value)
    End Sub


End Class

End Namespace
