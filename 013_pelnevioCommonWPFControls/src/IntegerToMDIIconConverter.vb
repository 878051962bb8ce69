' Turns an integer into an icon name string built from its digit, with fixed names for values
' outside 0 to 9.
Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Konvertiert Integerwerte in ein Mdi Icon, z.B. 1 in mdi-numeric-1-box
''' </summary>
<ValueConversion(GetType(Integer), GetType(String))>
Public Class IntegerToMDIIconConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            ' CInt rounds, so 3.6 gives mdi-numeric-4-box. Null becomes 0, while text that is not
            ' a number ends in the catch and returns Nothing.
            Dim parsedNumber As Integer = CInt(value)
            ' Clamping at both ends guarantees that the built name always holds a single digit
            ' from 0 to 9.
            If parsedNumber < 0 Then
                Return "mdi-blank"
            ElseIf parsedNumber > 9 Then
                Return "mdi-numeric-9-plus-box"
            Else
                Return "mdi-numeric-" & CInt(value).ToString & "-box"
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
