' Defines a numeric field holding a Double. Storage text and parsing both use the invariant
' culture, so "1.5" is written and read the same on any machine. Display uses two decimals in the
' current culture. When CurrencySymbol, an XML attribute, is not empty, display switches to
' currency format and the editor to a currency picker. Compare sorts empty values before numbers.
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Enumerations
Imports Newtonsoft.Json.Linq
Imports System.Globalization

Namespace Definition
    <Xml.Serialization.XmlRoot("Field")>
    <Xml.Serialization.XmlType("Float")>
    Public Class DefinitionFloat
        Inherits DefinitionNumeric(Of Double)

        ''' <summary>
        ''' Shared logger for formatting failures.
        ''' </summary>
        Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

        Public Overrides Function _GetFieldTypeName() As String
            Return "Float"
        End Function


        Public Overrides ReadOnly Property DotNetType As Type

            Get
                Return GetType(Double)
            End Get
        End Property

        Public Sub New()
            MyBase.New(FrameworkDataTypes.RealType)

            ' An empty symbol means a plain number: F2 display and the float picker.
            CurrencySymbol = ""
        End Sub

        Public Overrides Function SerializeToString(value As Object) As String
            ' Single is accepted as well as Double; any other value, including Nothing, throws.
            ' The text uses the invariant culture.
            If (TypeOf value Is Double) OrElse (TypeOf value Is Single) Then
                Return Convert.ToString(value, CultureInfo.InvariantCulture)
            Else
                Throw New ArgumentException("The provided Value is not of type Single or Double")
            End If
        End Function

        ''' <summary>
        ''' Blank or unparsable text yields 0.0 instead of failing. "min" and "max" in any letter
        ''' case map to the Double extremes. TryParse uses the invariant culture.
        ''' </summary>
        Protected Overrides Function Parse(StringValue As String) As IComparable
            Dim result As Double = 0
            If StringValue Is Nothing OrElse StringValue.Trim = "" Then Return 0.0

            Select Case StringValue.ToLower
                Case ""
                    Return 0.0
                Case "min"
                    Return Double.MinValue
                Case "max"
                    Return Double.MaxValue
                Case Else
                    ' Thousands separators are allowed, so "1,234.5" parses to 1234.5; under the
                    ' invariant culture a comma is never the decimal sign, so "1,5" gives 15.
                    If Double.TryParse(StringValue, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, result) Then
                        Return result
                    Else
                        Return 0.0
                    End If
            End Select
        End Function
        Protected Overrides Function _DeSerializeFromJToken(token As JToken) As Object
            Return token.Value(Of Double)
        End Function


        Protected Overrides Function _FormatValue(value As Object) As String
            Try
                Dim strValue As String
                Dim realValue As Double

                ' Late-bound conversion from Object; a value that cannot become a Double throws,
                ' and the catch below logs a warning and returns error text instead of a number.
                realValue = value

                ' Only whether CurrencySymbol is empty matters here: C2 takes its currency sign
                ' from the current culture, and both formats round to two places, e.g. 3.14159
                ' gives 3.14.
                If CurrencySymbol <> "" Then
                    strValue = realValue.ToString("C2")
                Else
                    strValue = realValue.ToString("F2")
                End If

                Return strValue
            Catch ex As Exception
                log.Warn("Error formatting Integer")
                Return "#Fehler beim Formatieren"
            End Try

        End Function

        ''' <summary>
        ''' Values that StringHelper.IsNullOrEmpty treats as empty sort first and equal each other;
        ''' two non-empty values are cast to Double and compared as numbers, so 2 sorts before 10,
        ''' unlike a text comparison.
        ''' </summary>
        Public Overrides Function Compare(x As Object, y As Object) As Integer
            If StringHelper.IsNullOrEmpty(x) Then
                If StringHelper.IsNullOrEmpty(y) Then
                    Return 0
                Else
                    Return -1
                End If
            Else
                If StringHelper.IsNullOrEmpty(y) Then
                    Return 1
                Else
                    Return CType(x, Double).CompareTo(CType(y, Double))
                End If
            End If
        End Function

        <Xml.Serialization.XmlAttribute()>
        Public Property CurrencySymbol As String

        Public Overrides ReadOnly Property DefaultEditorType As EditorTypes
            Get
                ' Checked on every read, so setting CurrencySymbol later changes the editor too.
                If CurrencySymbol <> "" Then Return EditorTypes.CurrencyPicker Else Return EditorTypes.FloatPicker
            End Get
        End Property
    End Class
End Namespace
