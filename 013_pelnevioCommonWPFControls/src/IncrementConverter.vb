' Adds a step to a bound number and writes every sum to the trace log. The step comes from the
' converter parameter and defaults to 1.
Imports System.Globalization
Imports System.Windows.Data
Imports pelnevio.Common.Logging

<ValueConversion(GetType(Double), GetType(Double))>
Public Class IncrementConverter
    Implements IValueConverter

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger())

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim resultValue As Object = value
        Dim Add As Double = 0
        Dim inc As Double = 1

        ' A parameter of "0.5" with a value of 2 gives 2.5.
        If parameter IsNot Nothing Then
            inc = CDbl(parameter)
        End If

        ' A missing value is only logged here. The CDbl below turns Nothing into 0, so the result
        ' is just the step.
        If resultValue Is Nothing Then
            Add = 0
            log.Debug("Kein Wert für IncrementConverter erhalten")
        End If

        Add = CDbl(resultValue) + inc

        log.Trace("IncrementConverter: {0} + {1} = {2}", Function() New Object() {value, inc, Add})

        Return Add
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
