' Holds one script parameter value as a dependency property so it can be bound in XAML. The value
' defaults to Nothing.
Imports System.Windows

Public Class ScriptParameter
    Inherits DependencyObject


    Public Property Value As Object
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(value As Object)
            SetValue(ValueProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Object), GetType(ScriptParameter), New PropertyMetadata(Nothing))
End Class
