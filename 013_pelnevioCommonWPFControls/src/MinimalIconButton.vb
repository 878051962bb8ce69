' Declares two button controls whose static constructors point DefaultStyleKey at their own type,
' so each uses its own theme style; the toggle variant inherits the icon and overlay names.
Imports System.Windows
Imports System.Windows.Controls

Public Class MinimalIconButton
    Inherits Button

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(MinimalIconButton), New FrameworkPropertyMetadata(GetType(MinimalIconButton)))
    End Sub

End Class

Public Class MinimalIconToggleButton
    Inherits IconToggleButtonBase

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(MinimalIconToggleButton), New FrameworkPropertyMetadata(GetType(MinimalIconToggleButton)))
    End Sub

End Class
