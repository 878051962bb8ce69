' Multiplies all numeric values of a MultiBinding into one product.
Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Multipliziert zwei Werte mit einander
''' </summary>
Public Class MultiplyConverter
    Implements IMultiValueConverter
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim multiNumber As Double = 1
        For i = 0 To values.Length - 1
            ' Only values that are already Double take part, so integers, strings and UnsetValue
            ' are skipped. For example, {2.0, 3.0, "4"} gives 6, and with no Double at all the
            ' product stays 1.
            If TypeOf values(i) Is Double Then multiNumber *= CDbl(values(i))
        Next
        Return multiNumber
    End Function

    Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
