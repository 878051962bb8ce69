' WPF value converter that maps a date to its calendar bordering through the CalendarBordering
' extension, with Undefined as the fallback; converting back is not supported.
Imports System.Globalization
Imports System.Windows.Data
Imports pelnevio.Common.Utilities

<ValueConversion(GetType(Date), GetType(Enumerations.Borderings))>
Public Class DateBorderConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Any exception, whether from CDate on a non-date value or from CalendarBordering, falls
        ' through to the Undefined result below.
        Try
            Return CDate(value).CalendarBordering()
        Catch ex As Exception
            ' nop
        End Try
        Return Enumerations.Borderings.Undefined
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
