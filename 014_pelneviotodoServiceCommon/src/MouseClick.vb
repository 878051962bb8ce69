' Describes a mouse click as the button pressed together with the keyboard modifiers held.
Imports GalaSoft.MvvmLight.Command

Public Class MouseClick
    Public Enum Buttons
        Left
        Right
        Middle
    End Enum

    Public Property Button As Buttons
    Public Property Modifier As KeyboardModifiers
End Class
