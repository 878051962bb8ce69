' Extracts one part of a file path from the bound string, with the converter parameter choosing
' which System.IO.Path function to apply. For example, C:\data\report.txt gives report.txt by
' default.
Imports System.Globalization
Imports System.IO
Imports System.Windows.Data

''' <summary>
''' Gibt einen Pfadteil zurück.
''' Mögliche Parameter: "FileName", "FilenameWithoutExtension", "Extension", "DirectoryName", "PathRoot", "ExtensionOnly"
''' </summary>
<ValueConversion(GetType(String), GetType(String))>
Public Class FilePathConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            Dim Token As String = "Filename"
            ' Lower-casing makes the token match regardless of case. A missing parameter, or any
            ' token not listed below, falls through to the plain file name.
            If parameter IsNot Nothing Then Token = parameter.ToString.ToLower
            Dim FileName As String = ""
            ' A null value becomes an empty string, so the Path calls receive text rather than
            ' Nothing.
            If value IsNot Nothing Then FileName = value.ToString
            Select Case Token
                Case "filenamewithoutextension"
                    Return System.IO.Path.GetFileNameWithoutExtension(FileName)
                Case "extension"
                    Return System.IO.Path.GetExtension(FileName)
                Case "directoryname"
                    Return System.IO.Path.GetDirectoryName(FileName)
                Case "pathroot"
                    Return System.IO.Path.GetPathRoot(FileName)
                Case "extensiononly"
                    Dim ext As String = Path.GetExtension(FileName)
                    ' GetExtension keeps the leading dot, so .txt becomes txt here. A path without
                    ' an extension yields an empty string.
                    If ext.Length > 1 Then Return Mid(ext, 2)
                    Return ""
                Case Else
                    Return System.IO.Path.GetFileName(FileName)
            End Select
        Catch ex As Exception
            ' If a Path call throws, the bound value is shown unchanged.
            Return value
        End Try
    End Function
    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
