' Shows the runtime type name of the bound value, either short or namespace-qualified depending on
' the parameter.
Imports System.Globalization
Imports System.Windows.Data

<ValueConversion(GetType(Object), GetType(String))>
Public Class TypeNameConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A null value shows the literal text Nothing.
        If value Is Nothing Then Return "Nothing"

        ' CBool accepts True or the text "True". With it, a String value shows as System.String;
        ' without it, as String. A missing parameter counts as False.
        If CBool(parameter) Then
            Return value.GetType.FullName
        Else
            Return value.GetType.Name
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class
