' WPF value converter that turns a string into an image source through
' ConverterHelpers.StringToImageUriSource. It returns Nothing for missing or empty input and for
' any exception during loading, so the bound target is left blank instead of the exception
' reaching the binding.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Resources

<ValueConversion(GetType(String), GetType(ImageSource))>
Public Class StringToImageResourceConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            If value Is Nothing OrElse String.IsNullOrEmpty(value) Then Return Nothing
            Return ConverterHelpers.StringToImageUriSource(value.ToString)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
