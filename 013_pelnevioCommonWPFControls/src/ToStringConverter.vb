' One-way binding converter that shows any value through its ToString and shows an empty string
' for null.
Imports System.Globalization
Imports System.Windows.Data

Public Class ToStringConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If value IsNot Nothing Then Return value.ToString
        Return ""
    End Function

    ''' <summary>
    ''' Converting back is not supported and always throws.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
