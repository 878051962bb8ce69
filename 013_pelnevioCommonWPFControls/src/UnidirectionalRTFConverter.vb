' Supplies RTF text to a binding. Strings that already begin with the RTF header pass through
' unchanged, and any other text is wrapped by RTFConverter.PlainTextToRtf. Null, or any error
' during conversion, gives RTFConverter.Empty.
Imports System.Globalization
Imports Utilities
Imports pelnevio.Common.Logging
Imports System.Windows
Imports System.Windows.Data

<ValueConversion(GetType(String), GetType(String))>
Public Class UnidirectionalRTFConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            If value Is Nothing Then Return RTFConverter.Empty

            Dim s = CStr(value)

            ' The check needs more than six characters, so the header "{\rtf1" by itself is
            ' treated as plain text.
            If s.Length > 6 AndAlso Left(s, 6) = "{\rtf1" Then
                Return s
            End If

            Return RTFConverter.PlainTextToRtf(s)
        Catch ex As Exception
            Return RTFConverter.Empty
        End Try
    End Function

    ''' <summary>
    ''' The value is returned unchanged, with no conversion back from RTF.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return value
    End Function
End Class
