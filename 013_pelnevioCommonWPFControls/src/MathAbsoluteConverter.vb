' Returns the absolute value of a bound number. For example, -12.5 shows as 12.5.
Imports System.Globalization
Imports System.Windows.Data

<ValueConversion(GetType(Double), GetType(Double))>
Public Class MathAbsoluteConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' There is no catch here, so a value CDbl cannot read throws into the binding. A null
        ' value becomes 0.
        Return Math.Abs(CDbl(value))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
