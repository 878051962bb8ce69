' Describes an integer field whose values are held as Long, and supplies its type name,
' comparison, parsing, formatting, serialization, default and export behaviour. When a choice list
' is present, values are mapped to and from choice texts: Compare reads texts through
' AssertInteger, _FormatValue turns a stored number into its text, and GetXElements exports the
' matching choice. Parse turns the Min/Max bound texts into the values the numeric base class
' checks in Verify.
Imports System.Xml.Serialization
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq

Namespace Definition

    <XmlRoot("Field")>
    <XmlType("Int")>
    Public Class DefinitionInteger
        Inherits DefinitionNumeric(Of Long)

        Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger)


        ''' <summary>
        ''' The type name "Int" is the same as the XmlType this class is serialized under.
        ''' </summary>
        Public Overrides Function _GetFieldTypeName() As String
            Return "Int"
        End Function

        ''' <summary>
        ''' An empty value sorts before any value, and two empty values are equal. Otherwise the
        ''' values are compared as Long: 3 and 7 give a negative result.
        ''' </summary>
        Public Overrides Function Compare(x As Object, y As Object) As Integer
            If pelnevio.Common.Utilities.StringHelper.IsNullOrEmpty(x) Then
                If pelnevio.Common.Utilities.StringHelper.IsNullOrEmpty(y) Then
                    Return 0
                Else
                    Return -1
                End If
            ElseIf pelnevio.Common.Utilities.StringHelper.IsNullOrEmpty(y) Then
                Return 1
            Else
                ' Both sides go through AssertInteger, so text that cannot be read becomes 0:
                ' "abc" and "0" compare equal, and "abc" sorts before "5".
                Return AssertInteger(x).CompareTo(AssertInteger(y))
            End If
        End Function

        Public Overrides ReadOnly Property DotNetType() As Type
            Get
                Return GetType(Long)
            End Get
        End Property

        ''' <summary>
        ''' A string that matches a choice text is read as that choice's stored value. Anything that
        ''' does not parse as a Long, or that throws, counts as 0.
        ''' </summary>
        Private Function AssertInteger(val As Object) As Long
            Try

                If TypeOf (val) Is String Then
                    If Choices IsNot Nothing AndAlso Choices.Entries.Count > 0 Then
                        ' Matching is exact and case-sensitive on the choice text, and the first
                        ' matching entry wins when texts repeat.
                        Dim Choice As DefinitionChoiceBase = Choices.Entries.FirstOrDefault(Function(c) c.ChoiceText = CStr(val))

                        If Choice IsNot Nothing Then
                            ' A choice value that is not a valid Long throws here and is caught
                            ' below, so the result becomes 0.
                            Return Long.Parse(Choice.ChoiceValue)
                        End If
                    End If
                End If

                Dim i As Long

                ' Non-string inputs such as a boxed Integer or Long are read through their text
                ' form.
                If Long.TryParse(val.ToString, i) Then Return i


            Catch ex As Exception

            End Try

            Return 0
        End Function

        ''' <summary>
        ''' Shared by every integer field: when True, a value missing from the choice list is shown
        ''' as a marker text instead of an empty string.
        ''' </summary>
        Public Shared Property ReturnMissingChoiceInfo As Boolean = False

        ''' <summary>
        ''' formats values for string output. For integers, this replaces known text
        ''' </summary>
        ''' <param name="value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function _FormatValue(value As Object) As String
            Try
                ' CLng turns Nothing into 0 and accepts numeric strings; non-numeric text throws
                ' and ends in the error text from the catch below.
                Dim intValue As Long = CLng(value)

                If Choices Is Nothing OrElse Choices.Entries.Count = 0 Then Return intValue.ToString

                Dim ChoiceText = Choices.GetTextByValue(intValue.ToString)

                ' Example: the choices hold values 1 and 2 and the value is 5. The text lookup
                ' gives "", so the result is "" or, with ReturnMissingChoiceInfo set, "#Wert 5
                ' nicht gefunden".
                If ChoiceText = "" AndAlso ReturnMissingChoiceInfo Then
                    Return String.Format("#Wert {0} nicht gefunden", intValue)
                End If

                Return ChoiceText

            Catch ex As Exception
                log.Warn("Error formatting Integer")
                Return "#Fehler beim Formatieren"
            End Try
        End Function

        Public Sub New()
            MyBase.New(Enumerations.FrameworkDataTypes.IntType)
        End Sub

        Public Overrides Function SerializeToString(value As Object) As String
            ' Only a boxed Long or Integer passes; Nothing, strings and other numeric types throw.
            If TypeOf value Is Long OrElse TypeOf value Is Integer Then
                Return value.ToString
            Else
                Throw New ArgumentException("The provided Value is not of type Long or Integer")
            End If
        End Function

        Public Overrides Function GetDemoValue() As Object
            Dim val As Long

            ' Returns Nothing when there is no demo or the demo yields no value.
            If Me.Demo IsNot Nothing AndAlso Me.Demo.GetExampleValue(val) Then Return val

            Return Nothing
        End Function

        Protected Overrides Function Parse(StringValue As String) As IComparable
            Dim val As Long = 0

            ' An empty or blank bound means 0, not an open range.
            If StringValue Is Nothing OrElse StringValue.Trim = "" Then Return 0

            ' The keywords "min" and "max", in any case, open the bound to the full Long range.
            ' These are the defaults of MinValue and MaxValue in the base class, so an unset bound
            ' does not restrict. Unreadable text such as "1.5" becomes 0.
            Select Case StringValue.ToLower
                Case ""
                    Return 0

                Case "min"
                    Return Long.MinValue

                Case "max"
                    Return Long.MaxValue

                Case Else
                    If Long.TryParse(StringValue, val) Then
                        Return val
                    Else
                        Return 0
                    End If

            End Select

        End Function


        Protected Overrides Function _DeSerializeFromJToken(token As JToken) As Object
            Return token.Value(Of Long)
        End Function

        Public Overrides ReadOnly Property DefaultEditorType As Enumerations.EditorTypes
            Get
                ' With any choice entries, the choice list editor is used instead of the number
                ' picker.
                If Me.Choices IsNot Nothing AndAlso Me.Choices.Entries.Count > 0 Then Return Enumerations.EditorTypes.IntChoiceListText

                Return Enumerations.EditorTypes.IntegerPicker
            End Get
        End Property

        Public Overrides ReadOnly Property DefaultValue As Object
            Get
                Dim iv As Long = 0

                ' Example: a DefinitionDefault of "42" gives 42L, and an empty default or "x"
                ' gives 0L.
                If DefinitionDefault <> "" AndAlso Long.TryParse(DefinitionDefault, iv) Then
                    Return iv
                Else
                    Return 0L
                End If
            End Get
        End Property


        Public Overrides Function GetXElements(value As Object, options As todoService.XMLExportOptions) As System.Collections.Generic.IEnumerable(Of System.Xml.Linq.XElement)
            Try
                ' With a choice list, the export uses the matched choice's own elements instead of
                ' the plain value. Any exception becomes a single ExportError element that carries
                ' the message.
                If value IsNot Nothing AndAlso Choices IsNot Nothing AndAlso Choices.Entries.Count > 0 Then
                    Return Choices.GetChoiceByValue(value.ToString).GetXElements
                End If

                Return MyBase.GetXElements(value, options)

            Catch ex As Exception
                log.Warn("Error while deserializing IntMulti")
                Return {New XElement("ExportError", ex.Message)}
            End Try
        End Function

    End Class

End Namespace
