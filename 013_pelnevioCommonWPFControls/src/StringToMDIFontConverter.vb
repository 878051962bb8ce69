' Converts an icon name, with or without an "mdi-" prefix, into the single glyph character for
' that icon in an icon font. The icon list is shared and loaded lazily: it is deserialized from an
' embedded JSON resource through the locator's JsonHelper. Each name is looked up by scanning the
' list once, and the hex code found is cached in a per-list dictionary. Unknown names and failed
' lookups fall back to a fixed hex code.
Imports System.Globalization
Imports System.Net
Imports System.Windows.Data
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Communication
Imports pelnevio.todoService.Common

<ValueConversion(GetType(String), GetType(String))>
Public Class StringToMDIFontConverter
    Implements IValueConverter

    Shared ReadOnly Property IconNames As MDIIconList
        Get
            If _IconNames Is Nothing Then
                ' Creating this instance runs MDIIconList's shared constructor, which registers
                ' the JsonHelper that the next line uses. If deserialization fails, this empty
                ' list stays in place.
                _IconNames = New MDIIconList()

                Try
                    _IconNames = TodoServiceLocator.JsonHelper.FromResource(Of MDIIconList)("mdi", "galroZa")
                Catch ex As Exception
                    log.Error(ex, "Error while deserializing MDI Icon List")
                End Try
            End If

            Return _IconNames
        End Get
    End Property

    Private Shared _IconNames As MDIIconList

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' An empty string for null means no glyph is shown.
        If value Is Nothing Then Return ""

        ' The length check requires more than four characters, so a bare "mdi-" is kept as it is.
        ' For example, "mdi-home" becomes "home".
        If Len(CStr(value)) > 4 AndAlso Left(CStr(value), 4) = "mdi-" Then
            value = Mid(CStr(value), 5)
        End If

        Dim hex As String = IconNames.GetHexFromName(CStr(value))
        ' Turns the hex code into a numeric character reference and decodes it to the glyph.
        ' For example, hex "41" becomes "&#x41;", which decodes to "A".
        Return WebUtility.HtmlDecode("&#x" & hex & ";")
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    Class MDIIconList

        Shared Sub New()
            ' Registers a JsonHelper factory that reads resources through pack URIs. It runs once,
            ' before the first MDIIconList exists.
            TodoServiceLocator._Register(Of JsonHelper)(Function() New JsonHelper(AddressOf ExportResources.PackURIToStreamReader))
        End Sub

        Private _LookupDictionary As Dictionary(Of String, String)
        Private ReadOnly Property LookupDictionary As Dictionary(Of String, String)
            Get
                ' The dictionary is created on first use, so a deserialized instance starts with
                ' an empty cache.
                If _LookupDictionary Is Nothing Then
                    _LookupDictionary = New Dictionary(Of String, String)
                End If
                Return _LookupDictionary
            End Get
        End Property

        Public Function GetHexFromName(ByVal iconName As String) As String
            Try
                ' On a cache miss, the list is scanned for the first exact, case-sensitive name
                ' match. Only names that are found get cached, so an unknown name is scanned again
                ' on every call.
                If Not LookupDictionary.ContainsKey(iconName) Then
                    Dim iconHex = icons.FirstOrDefault(Function(m) m.name = iconName)

                    If iconHex IsNot Nothing Then
                        LookupDictionary(iconHex.name) = iconHex.hex
                    Else
                        Return "f68c"
                    End If
                End If
                Return LookupDictionary(iconName)

            Catch ex As Exception
                ' If icons is Nothing, as in the empty list left after a failed load, the scan
                ' throws and ends here with the fallback code.
                log.Warn(ex, "Error while trying to lookup icon {0}", Function() New Object() {iconName})
                Return "f68c"
            End Try
        End Function

        Public Property version As String
        Public Property icons As List(Of MDIIconName)
    End Class


    Class MDIIconName
        Implements IFindable

        Public Property name As String
        Public Property hex As String
        Public Property version As String
        Public Overrides Function ToString() As String
            Return name
        End Function

        ''' <summary>
        ''' Scores 1 when the name contains the search text, ignoring case, and 0 otherwise. For
        ''' example, "ArR" matches "arrow".
        ''' </summary>
        Public Function Matches(pattern As SearchPattern) As Double Implements IFindable.Matches
            If name.ToLower.Contains(pattern.UserProvidedSearchText.ToLower) Then Return 1
            Return 0
        End Function
    End Class
End Class
