Imports System.Globalization

Namespace Converter

    ''' <summary>
    ''' The converter parameter as a Thickness (ChoiceView's Padding: ConverterParameter="3 4 3 5");
    ''' the bound value is not read.
    ''' </summary>
    <ValueConversion(GetType(Object), GetType(Thickness))>
    Public Class ParameterThicknessConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If parameter Is Nothing Then Return New Thickness(0)
            Return New ThicknessConverter().ConvertFromInvariantString(parameter.ToString())
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' The size of a tool icon (ToolDocker.xaml): a number as it is; anything else leaves the size
    ''' to the layout (NaN).
    ''' </summary>
    <ValueConversion(GetType(Object), GetType(Double))>
    Public Class ToolSizeConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value IsNot Nothing AndAlso TypeOf value IsNot String AndAlso IsNumeric(value) Then Return CDbl(value)
            Return Double.NaN
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

End Namespace
