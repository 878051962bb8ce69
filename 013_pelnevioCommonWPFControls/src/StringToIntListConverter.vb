' Parses comma-separated text into a List(Of Long) and joins Long or Integer sequences back into
' such text. It is the lenient counterpart of IntListToStringConverter.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Windows.Data

<ValueConversion(GetType(String), GetType(IEnumerable(Of Long)))>
Public Class StringToIntListConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim resultList As New List(Of Long)
        ' Null, non-string and empty values give an empty list rather than Nothing.
        If value IsNot Nothing AndAlso TypeOf value Is String AndAlso CStr(value) <> "" Then
            For Each vi In Split(CStr(value), ",")
                ' An empty entry as in "1,,2", or a non-number, is skipped.
                Dim n As Long
                ' TryParse accepts surrounding spaces but not decimals, so "3, 1.5,8" gives {3,
                ' 8}.
                If Long.TryParse(vi, n) Then resultList.Add(n)
            Next
        End If

        Return resultList
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            ' Integer sequences are checked separately, because a List(Of Integer) does not count
            ' as IEnumerable(Of Long). Any other type, including a List(Of String), gives an empty
            ' string.
            If value IsNot Nothing AndAlso (TypeOf value Is IEnumerable(Of Long) OrElse TypeOf value Is IEnumerable(Of Integer)) Then
                Return String.Join(",", DirectCast(value, IEnumerable).Cast(Of Object)())
            Else
                Return ""
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
