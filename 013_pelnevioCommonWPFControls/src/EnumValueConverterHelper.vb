''' <summary>
''' Unwraps EnumWrapperBase items to their boxed enum value in both directions, so bindings see the
''' plain enum rather than the wrapper; any other value passes through unchanged.
''' </summary>
Public Class EnumValueConverterHelper
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is EnumSelectorBase.EnumWrapperBase Then
            Return DirectCast(value, EnumSelectorBase.EnumWrapperBase).OriginalValue
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' ConvertBack mirrors Convert, so a wrapper coming back from the target also yields its enum
    ''' value.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If TypeOf value Is EnumSelectorBase.EnumWrapperBase Then
            Return DirectCast(value, EnumSelectorBase.EnumWrapperBase).OriginalValue
        Else
            Return value
        End If
    End Function
End Class
