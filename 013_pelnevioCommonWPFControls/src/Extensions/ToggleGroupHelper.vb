' Binds a ToggleButton's IsChecked to a shared source property through a converter, using two
' attached properties. Value names the bound source, and ToggleValue is the value this button
' stands for. Both properties share one change handler that acts only when both are present, so
' whichever is set last triggers the rewiring. The converter is created once and shared by every
' button.
Imports System.Windows.Controls.Primitives

Namespace Extensions
Public Class ToggleGroupHelper

    Private Shared _ToggleConverterInt As mvvm.RadioButtonCheckedConverterInt

    Private Shared ReadOnly Property ToggleConverterInt As mvvm.RadioButtonCheckedConverterInt
        Get
            ' Created on first use and shared by all bindings; each binding supplies its own
            ' ToggleValue as ConverterParameter.
            If _ToggleConverterInt Is Nothing Then
                _ToggleConverterInt = New mvvm.RadioButtonCheckedConverterInt
            End If
            Return _ToggleConverterInt
        End Get
    End Property

    Public Shared ReadOnly ToggleValueProperty As DependencyProperty = _
        DependencyProperty.RegisterAttached("ToggleValue", GetType(Object), GetType(ToggleGroupHelper), _
            New PropertyMetadata(Nothing, AddressOf ToggleValuePropertyChanged))

    Public Shared ReadOnly ValueProperty As DependencyProperty = _
        DependencyProperty.RegisterAttached("Value", GetType(Object), GetType(ToggleGroupHelper), _
            New PropertyMetadata(Nothing, AddressOf ToggleValuePropertyChanged))

    Public Shared Function GetToggleValue(element As DependencyObject) As Object
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        Return element.GetValue(ToggleValueProperty)
    End Function


    Public Shared Sub SetToggleValue(element As DependencyObject, value As Object)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        element.SetValue(ToggleValueProperty, value)
    End Sub


    Public Shared Function GetValue(element As DependencyObject) As Object
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        Return element.GetValue(ValueProperty)
    End Function


    Public Shared Sub SetValue(element As DependencyObject, value As Object)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        element.SetValue(ValueProperty, value)
    End Sub


    Private Shared Sub ToggleValuePropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If TypeOf d Is ToggleButton Then
            Dim tb As ToggleButton = CType(d, ToggleButton)

            Dim toggleValue As Object = tb.GetValue(ToggleGroupHelper.ToggleValueProperty)
            ' Value must be set through a binding, not a literal value: only its binding
            ' expression is used, and only its path is copied.
            Dim value As BindingExpression = tb.GetBindingExpression(ToggleGroupHelper.ValueProperty)
            If toggleValue IsNot Nothing AndAlso value IsNot Nothing Then
                ' The new binding copies just the path, so it resolves against the button's
                ' DataContext; Source, ElementName or RelativeSource on the Value binding are not
                ' carried over.
                Dim newBinding = New Binding(value.ParentBinding.Path.Path)

                newBinding.Converter = ToggleConverterInt
                newBinding.ConverterParameter = toggleValue
                ' TwoWay with PropertyChanged updates sends each change of IsChecked back to the
                ' source through the converter at once.
                newBinding.Mode = BindingMode.TwoWay
                newBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                BindingOperations.SetBinding(tb, ToggleButton.IsCheckedProperty, newBinding)
            End If
        End If
    End Sub

End Class
End Namespace
