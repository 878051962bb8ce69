' An items control exposing ColumnCount and RowCount as bindable dependency properties for its
' style to use; the class itself does nothing with the values beyond storing them.
Imports System.Windows
Imports System.Windows.Controls

Public Class UniformGridItemsControl
    Inherits ItemsControl


    Public Property ColumnCount As Integer
        Get
            Return GetValue(ColumnCountProperty)
        End Get
        Set(value As Integer)
            SetValue(ColumnCountProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ColumnCountProperty As DependencyProperty = DependencyProperty.Register("ColumnCount", GetType(Integer), GetType(UniformGridItemsControl), New PropertyMetadata(Nothing))

    Public Property RowCount As Integer
        Get
            Return GetValue(RowCountProperty)
        End Get
        Set(value As Integer)
            SetValue(RowCountProperty, value)
        End Set
    End Property
    Public Shared ReadOnly RowCountProperty As DependencyProperty = DependencyProperty.Register("RowCount", GetType(Integer), GetType(UniformGridItemsControl), New PropertyMetadata(Nothing))


    Shared Sub New()
        ' Without this override the control would use ItemsControl's default style instead of one
        ' keyed to UniformGridItemsControl.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(UniformGridItemsControl), New FrameworkPropertyMetadata(GetType(UniformGridItemsControl)))
    End Sub
End Class
