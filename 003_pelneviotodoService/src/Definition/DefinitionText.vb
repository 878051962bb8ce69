' Describes a text field that holds String values. Its choice list maps stored values to display
' texts in _FormatValue and in the XML export. TextFlags, together with the choices, decide the
' default editor. Demo values, JSON tokens and matches all work on the string form.
Imports System.Xml.Serialization
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq


Namespace Definition

    <XmlRoot("Field")>
    <XmlType("Text")>
    Public Class DefinitionText
        Inherits DefinitionField(Of String)


        Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger)

        Public Overrides Function _GetFieldTypeName() As String
            Return "Text"
        End Function


        ''' <summary>
        ''' formats values for string output. For strings, it simply calls ".ToString()"
        ''' </summary>
        ''' <param name="value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function _FormatValue(value As Object) As String
            Try
                ' A Nothing value throws here and ends in the error text from the catch.
                Dim stringValue As String = value.ToString

                If Choices Is Nothing OrElse Choices.Entries.Count = 0 Then Return stringValue

                Dim ChoiceText = Choices.GetTextByValue(stringValue.ToString)

                ' Unlike the integer field, a value missing from the choice list falls back to the
                ' raw string: with a choice mapping "a" to "Apple", the value "b" formats as "b".
                If ChoiceText = "" Then Return stringValue

                Return ChoiceText

            Catch ex As Exception
                log.Warn("Error formatting String")
                Return "#Fehler beim Formatieren"
            End Try
        End Function

        Protected Overrides Function _DeSerializeFromJToken(token As JToken) As Object
            Return token.Value(Of String)
        End Function


        Public Sub New()
            MyBase.New(Enumerations.FrameworkDataTypes.TextType)

            ' Starts without flags, so the default editor comes from the base class unless choices
            ' exist.
            Me.TextFlags = Enumerations.TextFieldFlags.NoFlags
        End Sub

        Public Overrides Function SerializeToString(value As Object) As String
            If value IsNot Nothing Then
                Return value.ToString
            Else
                ' Nothing is written as the literal marker "<null>", not as an empty string.
                Return "<null>"
            End If
        End Function

        Public Overrides Function GetDemoValue() As Object
            If Me.Demo IsNot Nothing Then
                Dim val As String = ""
                ' The demo's success result is ignored, so a demo that gives no value yields "".
                Me.Demo.GetExampleValue(val)

                Return val
            Else
                Return Nothing
            End If
        End Function

        Protected Overrides Function _Match(objectValue As Object, withValue As String, matchType As Syrenia.Expressions.MatchTypes, matchOptions As Syrenia.Expressions.MatchOptions) As Boolean
            ' A missing value never matches, whatever the match type.
            If objectValue Is Nothing Then Return False

            Return Syrenia.Expressions.MatchBase.MatchString(objectValue.ToString, withValue, matchType, matchOptions)
        End Function

        Public Overrides ReadOnly Property DefaultValue As Object
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property DotNetType() As Type
            Get
                Return GetType(String)
            End Get
        End Property

        Public Overrides ReadOnly Property DefaultEditorType As Enumerations.EditorTypes
            Get
                ' The order of these checks sets precedence: choices first, then RichText or
                ' LongText, then AutoCollect. Example: LongText plus AutoCollect gives
                ' MultiLineText.
                If Me.Choices IsNot Nothing AndAlso Me.Choices.Entries.Count > 0 Then Return Enumerations.EditorTypes.TextChoiceListText

                If Me.TextFlags.HasFlag(todoService.Enumerations.TextFieldFlags.RichText) OrElse Me.TextFlags.HasFlag(todoService.Enumerations.TextFieldFlags.LongText) Then Return Enumerations.EditorTypes.MultiLineText

                If Me.TextFlags.HasFlag(todoService.Enumerations.TextFieldFlags.AutoCollect) Then Return Enumerations.EditorTypes.AutoCompleteText

                Return MyBase.DefaultEditorType
            End Get
        End Property

        Public Overrides Function _GetFlagsJson() As String
            ' The flags are reported as the enum's name text.
            Return Me.TextFlags.ToString
        End Function

        <XmlAttribute>
        Public Property TextFlags As Enumerations.TextFieldFlags


        Public Overrides Function GetXElements(value As Object, options As todoService.XMLExportOptions) As System.Collections.Generic.IEnumerable(Of System.Xml.Linq.XElement)
            Try
                ' With choices, the matched choice's elements are exported, and errors turn into
                ' one ExportError element.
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
