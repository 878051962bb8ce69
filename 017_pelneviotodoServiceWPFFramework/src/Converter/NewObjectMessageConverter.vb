Imports System.Globalization

Namespace Converter

    ''' <summary>
    ''' A library's definition as the NewObjectMessage that its MakeNewObjectCommand takes
    ''' (the new-record buttons of the library views).
    ''' </summary>
    <ValueConversion(GetType(Definition.DefinitionObject), GetType(NewObjectMessage))>
    Public Class NewObjectMessageConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return New NewObjectMessage With {.TargetDefinition = TryCast(value, Definition.DefinitionObject)}
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

End Namespace
