' Parses non-empty text into a Long and formats Long or Integer values back into text. Input it
' cannot handle passes through unchanged or becomes an empty string.
Imports System.Globalization
Imports System.Windows.Data
Imports pelnevio.Common.Logging

<ValueConversion(GetType(String), GetType(Long))>
Public Class StringToLongConverter
    Implements IValueConverter

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger())

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Null, empty and non-string values are returned unchanged. Text that Long.Parse rejects,
        ' such as "12a" or a number above Long.MaxValue, is also returned unchanged after a
        ' warning is logged.
        If value IsNot Nothing AndAlso TypeOf value Is String AndAlso CStr(value) <> "" Then
            Try
                Return Long.Parse(CStr(value))
            Catch ex As Exception
                log.Warn(ex, "Error converting String to Long")
            End Try
        End If
        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            ' Only Long and Integer are formatted. A Double such as 3.0, or a null value, gives an
            ' empty string.
            If value IsNot Nothing AndAlso (TypeOf value Is Long OrElse TypeOf value Is Integer) Then
                Return value.ToString
            Else
                Return ""
            End If
        Catch ex As Exception
            log.Warn(ex, "Error converting number to string")
            Return ""
        End Try
    End Function
End Class
