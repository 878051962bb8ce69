' Turns an integer search-result count into a localized label. A count of zero or less gets the
' no-results text, exactly one gets the single-result text, and larger counts fill in the
' many-results format string.
Imports System.Globalization
Imports pelnevio.Common.Logging
Imports System.Windows.Data

<ValueConversion(GetType(Integer), GetType(String))>
Public Class IntegerToSearchResultCountConverter
    Implements IValueConverter


    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try

            Dim count As Integer = CInt(value)
            If count <= 0 Then Return LocalizationProvider.GetLocalizedValue("text_nosearchresults")
            If count = 1 Then Return LocalizationProvider.GetLocalizedValue("text_onesearchresult")
            ' The count is format argument 0, so a count of 7 fills the {0} placeholder with "7".
            Return String.Format(LocalizationProvider.GetLocalizedValue("text_manysearchresults"), CInt(value))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
