' Two multi-value converters that subtract every later value from the first: one works in Double,
' the other in Int32.
Imports System.Globalization
Imports System.Windows.Data

Public Class SubtractConverter
    Implements IMultiValueConverter
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Try
            ' The first value is converted with CDbl whatever its type, but later ones count only
            ' when they are already Double. For example, {10.0, 3.0, 2} gives 7.0.
            Dim resultNumber As Double = CDbl(values(0))
            For i = 1 To values.Length - 1
                If TypeOf values(i) Is Double Then resultNumber -= CDbl(values(i))
            Next
            Return resultNumber
        Catch ex As Exception
            ' An unconvertible first value, or an empty values array, gives 0.0.
            Return 0.0
        End Try
    End Function
    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

Public Class SubtractConverterInt32
    Implements IMultiValueConverter
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Try
            ' Every value here goes through CInt, which rounds half to even, so {10, 2.5, "3"}
            ' gives 10 - 2 - 3 = 5.
            Dim resultNumber As Int32 = CInt(values(0))
            For i = 1 To values.Length - 1
                resultNumber -= CInt(values(i))
            Next
            Return resultNumber
        Catch ex As Exception
            ' On failure, including a value outside the Int32 range, the result is 0.0 as a
            ' Double.
            Return 0.0
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
