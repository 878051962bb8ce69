' Defines the coordinate field type, whose values are GeoCoordinate objects. It reads values by
' passing the JSON token's text to GeoCoordinate.Parse, and writes them with
' GeoCoordinate.ToString. The class is compiled only when the NOGEO symbol is not defined.
Imports pelnevio.todoService.Enumerations
Imports Newtonsoft.Json.Linq
Imports System.Xml.Serialization
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Syrenia.Expressions

Namespace Definition
#If Not NOGEO Then
    ''' <summary>
    ''' All field types share the XML root "Field", so the XmlType name "Coordinate" is what marks
    ''' this subtype in serialized definitions.
    ''' </summary>
    <XmlRoot("Field"), XmlType("Coordinate")>
    Public Class DefinitionCoordinate
        Inherits DefinitionField(Of GeoCoordinate)

        Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

        Public Sub New()
            MyBase.New(FrameworkDataTypes.CoordinateType)
        End Sub

        Public Overrides Function SerializeToString(value As Object) As String
            Return _FormatValue(value)
        End Function

        Protected Overrides Function _DeSerializeFromJToken(token As JToken) As Object
            Return GeoCoordinate.Parse(token.ToString)
        End Function

        Public Overrides Function _GetFieldTypeName() As String
            Return "Coordinate"
        End Function

        Protected Overrides Function _FormatValue(value As Object) As String
            ' Values that are not GeoCoordinate fall back to their own ToString, so
            ' SerializeToString also accepts text that is already formatted.
            If TypeOf (value) Is GeoCoordinate Then Return CType(value, GeoCoordinate).ToString()
            Return value.ToString
        End Function

        Protected Overrides Function _Match(objectValue As Object, withValue As String, matchType As MatchTypes, matchOptions As MatchOptions) As Boolean
            Throw New NotImplementedException("No Expressions for Geodata implemented yet.")
        End Function
    End Class
#End If
End Namespace
