Imports System.Globalization

Namespace Converter

    ''' <summary>
    ''' Background of the reload button (LibraryStatusBar.xaml): red when the last load failed
    ''' (True), else transparent.
    ''' </summary>
    <ValueConversion(GetType(Boolean), GetType(Brush))>
    Public Class ReloadBackgroundConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value Is Boolean AndAlso CBool(value) Then Return Brushes.IndianRed
            Return Brushes.Transparent
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' Opacity of the reload button: fully visible when the last load failed (True), else faint.
    ''' </summary>
    <ValueConversion(GetType(Boolean), GetType(Double))>
    Public Class ReloadOpacityConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value Is Boolean AndAlso CBool(value) Then Return 1.0
            Return 0.4
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

End Namespace
