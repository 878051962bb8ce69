' Packs all the values of a MultiBinding into a single object array that can be bound as one
' value.
Imports System.Globalization
Imports System.Windows.Data

<ValueConversion(GetType(Object), GetType(Object()))>
Public Class MultiBindingToArrayConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Clone returns a new array, so the result does not share the array instance WPF passed
        ' in. The element objects themselves are shared, not copied.
        Return values.Clone
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
