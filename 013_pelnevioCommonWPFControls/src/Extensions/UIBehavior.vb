Imports System.Windows.Documents
Imports System.Windows.Navigation
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel

Namespace Extensions
Public Class UIBehavior

    ''' <summary>
    ''' makes a hyperlink external
    ''' </summary>
    Public Shared ReadOnly IsExternalProperty As DependencyProperty = _
        DependencyProperty.RegisterAttached("IsExternal", GetType(Boolean), GetType(UIBehavior), _
            New PropertyMetadata(False, AddressOf OnIsExternalChanged))

    Public Shared Function GetIsExternal(obj As DependencyObject) As Boolean
        Return CBool(obj.GetValue(IsExternalProperty))
    End Function

    Public Shared Sub SetIsExternal(obj As DependencyObject, value As Boolean)
        obj.SetValue(IsExternalProperty, value)
    End Sub

    Private Shared Sub OnIsExternalChanged(sender As Object, args As DependencyPropertyChangedEventArgs)
        ' Only Hyperlink targets are affected; on other elements the property is stored but does
        ' nothing.
        Dim target As Hyperlink = TryCast(sender, Hyperlink)
        If target IsNot Nothing Then
            If CBool(args.NewValue) Then
                ' Adding on True and removing on False keeps at most one subscription, since WPF
                ' calls this callback only when the value actually changes.
                AddHandler target.RequestNavigate, AddressOf Hyperlink_RequestNavigate
            Else
                RemoveHandler target.RequestNavigate, AddressOf Hyperlink_RequestNavigate
            End If
        End If
    End Sub


    Private Shared Sub Hyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
        ' Marking the event handled stops the hyperlink's own navigation.
        e.Handled = True
    End Sub


    ''' <summary>
    ''' Allows the cursor to select/deselect on mouseover rather than
    ''' requiring mouse clicks.
    ''' </summary>
    Public Shared ReadOnly CanHoverSelectProperty As DependencyProperty = _
        DependencyProperty.RegisterAttached("CanHoverSelect", GetType(Boolean), GetType(UIBehavior), _
            New PropertyMetadata(AddressOf CanHoverSelectChanged))

    ''' <summary>
    ''' State applied during a drag, shared by every hover-select toggle; set on mouse press, read
    ''' on mouse enter.
    ''' </summary>
    Private Shared CanHover_ToggleMode As Boolean = False


    '/// <summary>
    '/// Gets the value of the <see cref="CanHoverSelectProperty" /> dependency property for the specified element.
    '/// 
    '/// </summary>
    '/// <param name="element">The element to get the value from.</param>
    '/// <returns>The Enabled value.</returns>
    Public Shared Function GetCanHoverSelect(element As DependencyObject) As Boolean
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        Return element.GetValue(CanHoverSelectProperty)
    End Function


    Public Shared Sub SetCanHoverSelect(element As DependencyObject, value As Boolean)

        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        element.SetValue(CanHoverSelectProperty, value)
    End Sub


    Private Shared Sub CanHoverSelectChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' Only a True value attaches handlers; False, or a value CBool cannot convert, returns
            ' without touching existing subscriptions.
            If CBool(e.NewValue) = False Then Return
        Catch ex As Exception
            Return
        End Try

        Dim toggle = TryCast(d, ToggleButton)
        If toggle IsNot Nothing Then
            ' Weak event handlers, so the shared subscriptions do not keep toggles alive. Any earlier
            ' subscription is removed first so each handler is attached only once.
            WeakEventManager(Of UIElement, MouseEventArgs).RemoveHandler(toggle, "MouseEnter", AddressOf CanHover_OnMouseEnter)
            WeakEventManager(Of UIElement, MouseEventArgs).RemoveHandler(toggle, "GotMouseCapture", AddressOf CanHover_OnMouseCapture)
            WeakEventManager(Of UIElement, MouseEventArgs).AddHandler(toggle, "MouseEnter", AddressOf CanHover_OnMouseEnter)
            WeakEventManager(Of UIElement, MouseEventArgs).AddHandler(toggle, "GotMouseCapture", AddressOf CanHover_OnMouseCapture)
        End If
    End Sub


    Private Shared Sub CanHover_OnMouseEnter(sender As Object, e As MouseEventArgs)
        Dim toggle As ToggleButton = TryCast(sender, ToggleButton)
        If toggle IsNot Nothing Then
            ' Requires the left button to be still held, so ordinary hovering after release
            ' changes nothing.
            If e.LeftButton = MouseButtonState.Pressed Then
                toggle.IsChecked = CanHover_ToggleMode
            End If
        End If
    End Sub

    Private Shared Sub CanHover_OnMouseCapture(sender As Object, e As MouseEventArgs)
        If e.LeftButton = MouseButtonState.Pressed Then
            Dim toggle As ToggleButton = TryCast(sender, ToggleButton)
            If toggle IsNot Nothing Then
                ' Example: pressing on an unchecked toggle sets the mode to True and checks it;
                ' dragging across three more toggles then checks each of them.
                CanHover_ToggleMode = Not toggle.IsChecked.Value
                toggle.IsChecked = CanHover_ToggleMode
                ' The button captures the mouse on press; releasing the capture lets MouseEnter
                ' reach the neighbouring toggles during the drag.
                toggle.ReleaseMouseCapture()
            End If
        End If
    End Sub

End Class
End Namespace
