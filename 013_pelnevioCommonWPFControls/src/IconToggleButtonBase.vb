' Adds two string dependency properties, an icon name and an overlay name, to a WPF ToggleButton.
' Both default to Nothing, so styles and templates of derived buttons can bind to them.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Public Class IconToggleButtonBase
    Inherits ToggleButton

    ''' <summary>
    ''' Because these are registered as dependency properties, values can come from bindings, styles
    ''' or triggers. The CLR wrappers below only forward to GetValue and SetValue.
    ''' </summary>
    Public Shared ReadOnly SetIconNameProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(SetIconName), GetType(String), GetType(IconToggleButtonBase), New PropertyMetadata(Nothing))

    Public Shared ReadOnly SetOverlayNameProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(SetOverlayName), GetType(String), GetType(IconToggleButtonBase), New PropertyMetadata(Nothing))

    Public Property SetIconName As String
        Get
            Return GetValue(SetIconNameProperty)
        End Get
        Set(value As String)
            SetValue(SetIconNameProperty, value)
        End Set
    End Property

    Public Property SetOverlayName As String
        Get
            Return GetValue(SetOverlayNameProperty)
        End Get
        Set(value As String)
            SetValue(SetOverlayNameProperty, value)
        End Set
    End Property

End Class
