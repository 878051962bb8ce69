' Shows a factor such as 0.75 as the whole percent 75, and turns a percent back into a factor
' rounded to a chosen number of decimals.
Imports System.Windows.Data
Imports pelnevio.Common.Logging

<ValueConversion(GetType(Double), GetType(Integer))>
Public Class DoubleFactorToPercentConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            ' CInt rounds half to even, so 0.125 becomes 12.5 and then 12. Anything unconvertible
            ' shows as 100.
            Return CInt(CDbl(value) * 100)
        Catch
            Return 100
        End Try
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            ' The parameter sets the number of decimal places. If it is missing or unreadable it
            ' stays 1, so 37 gives 0.37, rounded to 0.4. Any other failure returns the factor 1.0.
            Dim parameterNumber As Integer = 1
            If parameter IsNot Nothing Then
                Try
                    parameterNumber = CInt(parameter)
                Catch ex As Exception : parameterNumber = 1
                End Try
            End If
            Return Math.Round(CInt(value) / 100.0, parameterNumber)
        Catch ex As Exception : Return 1.0
        End Try
    End Function
End Class
