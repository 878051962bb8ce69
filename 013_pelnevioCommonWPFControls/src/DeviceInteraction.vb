Imports System.Windows.Input
Imports pelnevio.todoService.Common

Module DeviceInteraction
    Public Function GetMouseClick(e As System.Windows.Input.MouseButtonEventArgs) As MouseClick
        Dim mo As New MouseClick()
        Select Case e.ChangedButton
            Case System.Windows.Input.MouseButton.Left
                mo.Button = MouseClick.Buttons.Left
            Case System.Windows.Input.MouseButton.Right
                mo.Button = MouseClick.Buttons.Right
            Case System.Windows.Input.MouseButton.Middle
                mo.Button = MouseClick.Buttons.Middle
            ' XButton1 and XButton2 fall here, so callers get Nothing for them and must check
            ' before use.
            Case Else
                Return Nothing
        End Select

        ' Modifiers come from the live keyboard state at call time, not from the event arguments.
        mo.Modifier = GetKeyboardModifiers()

        Return mo
    End Function

    Public Function GetKeyboardModifiers() As todoService.Common.KeyboardModifiers
        Dim mods As KeyboardModifiers = 0

        ' Each held key adds its flag value, e.g. Ctrl plus Shift gives CtrlKey + ShiftKey; with
        ' none held the result stays 0.
        If Keyboard.Modifiers.HasFlag(ModifierKeys.Alt) Then mods += KeyboardModifiers.AltKey
        If Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then mods += KeyboardModifiers.CtrlKey
        If Keyboard.Modifiers.HasFlag(ModifierKeys.Shift) Then mods += KeyboardModifiers.ShiftKey

        Return mods
    End Function
End Module
