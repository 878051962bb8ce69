' Compares the bound number with the number in the converter parameter and yields True only when
' the value is strictly smaller.
Imports System.Globalization
Imports System.Windows.Data

<ValueConversion(GetType(Double), GetType(Boolean))>
Public Class LessThanParameterConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            ' A value of 5 with parameter "5" gives False. A missing parameter counts as 0, and
            ' unreadable text falls through to False.
            Return CDbl(value) < CDbl(parameter)
        Catch
            Return False
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
