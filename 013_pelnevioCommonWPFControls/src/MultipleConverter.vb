' Multiplies a bound number by the factor in the converter parameter and divides by it on the way
' back, so a factor of 2 turns 10 into 20 and 20 back into 10.
Imports System.Globalization
Imports System.Windows.Data

<ValueConversion(GetType(Double), GetType(Double))>
Public Class MultipleConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            ' Double.Parse reads the parameter with the current culture. Any failure, including a
            ' null parameter, returns the value unchanged.
            Return CDbl(value) * Double.Parse(parameter.ToString)
        Catch ex As Exception
            Return value
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Try
            ' A parameter of 0 gives infinity here instead of an exception.
            Return CDbl(value) / CDbl(parameter)
        Catch ex As Exception
            Return value
        End Try
    End Function
End Class
