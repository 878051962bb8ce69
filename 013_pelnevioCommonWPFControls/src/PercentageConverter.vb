' Takes the percentage named in the parameter of the bound number, and reverses that on the way
' back.
Imports System.Globalization
Imports System.Windows.Data

<ValueConversion(GetType(Double), GetType(Double))>
Public Class PercentageConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            ' A value of 200 with parameter "25" gives 200 × 0.25 = 50, and ConvertBack turns 50 /
            ' 0.25 back into 200. Failures return the value unchanged, and a parameter of 0 makes
            ' ConvertBack return infinity.
            Return CDbl(value) * (Double.Parse(parameter.ToString) / 100)
        Catch ex As Exception
            Return value
        End Try
    End Function
    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            Return CDbl(value) / (Double.Parse(parameter.ToString) / 100)
        Catch ex As Exception
            Return value
        End Try
    End Function
End Class
