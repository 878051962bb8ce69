' Reports whether the bound value is null or, with Invert set, whether it is not null.
Imports System.Globalization
Imports System.Windows.Data

<ValueConversion(GetType(Object), GetType(Boolean))>
Public Class IsNullConverter
    Implements IValueConverter

    ''' <summary>
    ''' When True, Convert answers the opposite question, so a single class covers both checks.
    ''' </summary>
    Public Property Invert As Boolean = False
    ''' <summary>
    ''' Private still works, because WPF calls this method through the IValueConverter interface.
    ''' </summary>
    Private Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If Invert Then Return value IsNot Nothing
        Return value Is Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException("Cannot Convert")
    End Function
End Class
