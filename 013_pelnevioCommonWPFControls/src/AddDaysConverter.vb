' WPF value converter that drops the time of day from a bound date and shifts it by the whole
' number of days given as the converter parameter. Converting back is not supported.
Imports System.Windows.Data

<ValueConversion(GetType(Date), GetType(Date))>
Public Class AddDaysConverter
    Implements IValueConverter


    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            Dim d As DateTime = value
            d = d.Date
            ' With parameter "3", a value at 14:30 on some day becomes midnight three days later,
            ' because d.Date resets the time to 00:00 before the days are added.
            Return d.AddDays(CInt(parameter))
        Catch ex As Exception
            ' Any failure, such as a non-date value or a parameter that CInt cannot convert,
            ' returns DateTime.MinValue instead of throwing.
            Return DateTime.MinValue
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
