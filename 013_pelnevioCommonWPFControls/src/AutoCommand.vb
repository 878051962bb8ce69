' Executes a command the moment one is assigned to Command, passing a null parameter, so markup
' can trigger an action just by binding; appearance comes from the type's default style.
Imports System.Windows
Imports System.Windows.Controls

Imports System.Windows.Input
Public Class AutoCommand
    Inherits System.Windows.Controls.Control

    Public Property Command As ICommand
        Get
            Return GetValue(CommandProperty)
        End Get
        Set(value As ICommand)
            SetValue(CommandProperty, value)
        End Set
    End Property
    Public Shared ReadOnly CommandProperty As DependencyProperty = DependencyProperty.Register("Command", GetType(ICommand), GetType(AutoCommand), New PropertyMetadata(AddressOf OnAutoCommandChanged))

    Private Shared Sub OnAutoCommandChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Runs only when the value actually changes to a non-null command; CanExecute is not
        ' checked.
        If e.NewValue IsNot Nothing Then CType(e.NewValue, ICommand).Execute(Nothing)
    End Sub

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(AutoCommand), New FrameworkPropertyMetadata(GetType(AutoCommand)))
    End Sub
End Class
