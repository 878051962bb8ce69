Imports System.Globalization

Namespace Converters

    ''' <summary>
    ''' Visible for a value that has content; Hidden for Nothing, an empty string, False or zero.
    ''' </summary>
    <ValueConversion(GetType(Object), GetType(Visibility))>
    Public Class VisibilityConverter
        Implements IValueConverter

        ''' <summary>
        ''' Checks run in order and the first match wins; whatever none of them catches falls
        ''' through to Visible, such as a non-empty list or True. Hidden still keeps the element's
        ''' layout space.
        ''' </summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value Is Nothing Then Return Visibility.Hidden
            If TypeOf value Is String AndAlso CStr(value) = "" Then Return Visibility.Hidden
            If TypeOf value Is Boolean AndAlso Not CBool(value) Then Return Visibility.Hidden
            ' Strings are excluded, so the text "0" counts as content and stays Visible. CDbl
            ' brings any numeric type to one comparison: an Integer 0 or a Decimal 0.0 both give 0
            ' and hide.
            If IsNumeric(value) AndAlso TypeOf value IsNot String AndAlso CDbl(value) = 0 Then Return Visibility.Hidden
            Return Visibility.Visible
        End Function

        ''' <summary>
        ''' One-way only: the converter never writes a value back through the binding.
        ''' </summary>
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' Collapsed for Nothing or an empty (or blank) string, otherwise Visible.
    ''' </summary>
    <ValueConversion(GetType(String), GetType(Visibility))>
    Public Class StringNullOrEmptyVisibilityConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Any value is judged by its ToString text, so non-string values count as well. For
            ' example, "   " collapses, and so does an object whose text is blank. Collapsed also
            ' frees the layout space.
            If value Is Nothing OrElse String.IsNullOrWhiteSpace(value.ToString()) Then Return Visibility.Collapsed
            Return Visibility.Visible
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace

Namespace Global.pelnevio.Common

    ''' <summary>
    ''' Shared converter instances for XAML ({x:Static}).
    ''' </summary>
    Public NotInheritable Class CommonConverters

        ''' <summary>
        ''' The converters are reached only through the shared properties, so no instance is ever
        ''' made.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A count above zero is Visible, anything else Collapsed.
        ''' </summary>
        Public Shared ReadOnly Property IntToVis As IValueConverter = New IntToVisibilityConverter()

        ''' <summary>
        ''' Private, so the single shared IntToVis instance is the only way to use it.
        ''' </summary>
        Private Class IntToVisibilityConverter
            Implements IValueConverter

            Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
                Try
                    ' CInt rounds to even, so 0.6 becomes 1 and shows, while 0.5 becomes 0 and
                    ' collapses. A value that cannot convert, such as "abc" or one beyond Integer
                    ' range, throws; the empty Catch lets it fall through to Collapsed.
                    If value IsNot Nothing AndAlso CInt(value) > 0 Then Return Visibility.Visible
                Catch ex As Exception
                End Try
                Return Visibility.Collapsed
            End Function

            Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
                Throw New NotSupportedException()
            End Function
        End Class
    End Class
End Namespace
