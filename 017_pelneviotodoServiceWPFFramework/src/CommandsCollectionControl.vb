' Gives a user control two dependency properties: CommandsSource, an untyped object, and
' ButtonsStyle, a Style. Both default to Nothing. The CLR properties only wrap GetValue and
' SetValue. Bindings set the dependency properties directly, so any logic added to these setters
' would be bypassed.
Imports System.Windows

Public Class CommandsCollectionControl : Inherits Controls.UserControl

    Public Shared ReadOnly CommandsSourceProperty As DependencyProperty =
        DependencyProperty.Register("CommandsSource", GetType(Object), GetType(CommandsCollectionControl), New PropertyMetadata(Nothing))

    Public Shared ReadOnly ButtonsStyleProperty As DependencyProperty =
       DependencyProperty.Register("ButtonsStyle", GetType(Style), GetType(CommandsCollectionControl), New PropertyMetadata(Nothing))
    Public Property CommandsSource() As Object
        Get
            Return GetValue(CommandsSourceProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(CommandsSourceProperty, value)
        End Set
    End Property

    Public Property ButtonsStyle() As Style
        Get
            Return GetValue(ButtonsStyleProperty)
        End Get
        Set(ByVal value As Style)
            SetValue(ButtonsStyleProperty, value)
        End Set
    End Property
End Class
