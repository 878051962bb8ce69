Imports System.Globalization
Imports Newtonsoft.Json

''' <summary>
''' A point on the earth in degrees, the value of a coordinate field (DefinitionCoordinate):
''' ToString gives "latitude, longitude" in invariant culture, and Parse
''' reads that text back. In JSON (the record model) it is stored as that same text, which is
''' the form the field reads back.
''' </summary>
<JsonConverter(GetType(GeoCoordinate.TextConverter))>
Public Class GeoCoordinate

    Public Sub New(latitude As Double, longitude As Double)
        If latitude < -90 OrElse latitude > 90 Then Throw New ArgumentOutOfRangeException(NameOf(latitude))
        If longitude < -180 OrElse longitude > 180 Then Throw New ArgumentOutOfRangeException(NameOf(longitude))
        Me.Latitude = latitude
        Me.Longitude = longitude
    End Sub

    Public ReadOnly Property Latitude As Double
    Public ReadOnly Property Longitude As Double

    ''' <summary>
    ''' Reads "latitude, longitude" (decimal point, comma between). Other text throws FormatException.
    ''' </summary>
    Public Shared Function Parse(text As String) As GeoCoordinate
        Dim parts = text.Split(","c)
        If parts.Length <> 2 Then Throw New FormatException($"'{text}' is no coordinate")
        Return New GeoCoordinate(Double.Parse(parts(0).Trim(), CultureInfo.InvariantCulture),
                                 Double.Parse(parts(1).Trim(), CultureInfo.InvariantCulture))
    End Function

    Public Overrides Function ToString() As String
        Return String.Format(CultureInfo.InvariantCulture, "{0}, {1}", Latitude, Longitude)
    End Function

    Public Class TextConverter
        Inherits JsonConverter

        Public Overrides Function CanConvert(objectType As Type) As Boolean
            Return objectType Is GetType(GeoCoordinate)
        End Function

        Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
            writer.WriteValue(value.ToString())
        End Sub

        Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
            If reader.TokenType = JsonToken.Null Then Return Nothing
            Return Parse(CStr(reader.Value))
        End Function
    End Class
End Class
