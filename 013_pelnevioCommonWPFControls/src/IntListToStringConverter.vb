' Shows a sequence of whole numbers as comma-separated text and parses such text back into a
' List(Of Long). StringToIntListConverter performs the same pair in the opposite direction.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Windows.Data

<ValueConversion(GetType(IEnumerable(Of Long)), GetType(String))>
Public Class IntListToStringConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            ' Both checks are needed because generic variance does not apply to value types: a
            ' List(Of Integer) is not an IEnumerable(Of Long).
            If value IsNot Nothing AndAlso (TypeOf value Is IEnumerable(Of Long) OrElse TypeOf value Is IEnumerable(Of Integer)) Then
                ' Cast(Of Object) boxes each number so String.Join can format it. For example, {3,
                ' 14, 15} gives 3,14,15.
                Return String.Join(",", DirectCast(value, IEnumerable).Cast(Of Object)())
            Else
                Return ""
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim resultList As New List(Of Long)
        If value IsNot Nothing AndAlso TypeOf value Is String AndAlso CStr(value) <> "" Then
            For Each vi In Split(CStr(value), ",")
                ' Each piece must parse as a Long. Spaces around a piece are accepted, but an
                ' empty piece such as the middle of "1,,2" makes Long.Parse throw out of
                ' ConvertBack.
                resultList.Add(Long.Parse(vi))
            Next
        End If

        Return resultList
    End Function
End Class
