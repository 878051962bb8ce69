Imports System.Globalization

Namespace mvvm

    ''' <summary>
    ''' Binds a radio or toggle button to a shared value: the button is checked when the value
    ''' equals the parameter (the value the button stands for), and checking it writes the
    ''' parameter back. Unchecking writes nothing.
    ''' </summary>
    Public MustInherit Class RadioButtonCheckedConverterBase(Of T)
        Implements IValueConverter

        ''' <summary>
        ''' Turns the converter parameter (a string when set in XAML) into a T.
        ''' </summary>
        Protected MustOverride Function ToValue(parameter As Object) As T

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value Is Nothing OrElse parameter Is Nothing Then Return False
            Try
                Return ToValue(value).Equals(ToValue(parameter))
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            If value IsNot Nothing AndAlso CBool(value) Then
                Return ToValue(parameter)
            End If
            Return Binding.DoNothing
        End Function
    End Class

    Public Class RadioButtonCheckedConverterInt
        Inherits RadioButtonCheckedConverterBase(Of Integer)

        Protected Overrides Function ToValue(parameter As Object) As Integer
            Return CInt(parameter)
        End Function
    End Class
End Namespace
