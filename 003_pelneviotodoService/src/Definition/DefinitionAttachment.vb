' Defines a field whose value is a string but whose data type is binary, serving as a reference to
' an attachment. The value is written out as plain text, read from a JSON string token and
' compared as text. Its display text is the fixed word "Attachment", whatever the value holds.
' AttachmentType, an XML attribute, classifies the attachment and starts as Generic.
Imports pelnevio.todoService.Enumerations
Imports pelnevio.todoService.Syrenia.Expressions
Imports Newtonsoft.Json.Linq

Namespace Definition
    <Xml.Serialization.XmlRoot("Field")>
    <Xml.Serialization.XmlType("Attachment")>
    Public Class DefinitionAttachment
        Inherits DefinitionField(Of String)


        Public Overrides Function _GetFieldTypeName() As String
            Return "Attachment"
        End Function

        Public Sub New()
            MyBase.New(FrameworkDataTypes.BinaryType)
            AttachmentType = AttachmentTypes.Generic
        End Sub

        Public Overrides Function SerializeToString(value As Object) As String
            ' Nothing is written as empty text.
            Return If(value, "")
        End Function


        Protected Overrides Function _DeSerializeFromJToken(token As JToken) As Object
            Return token.Value(Of String)
        End Function

        Protected Overrides Function _FormatValue(value As Object) As String
            Return "Attachment"
        End Function

        ''' <summary>
        ''' The stored value is the attachment's ID, matched as text; Nothing never matches.
        ''' </summary>
        Protected Overrides Function _Match(objectValue As Object, withValue As String, matchType As MatchTypes, matchOptions As MatchOptions) As Boolean
            If objectValue Is Nothing Then Return False
            Return MatchBase.MatchString(objectValue.ToString, withValue, matchType, matchOptions)
        End Function

        Public Enum AttachmentTypes
            Generic
            Image
            Document
        End Enum


        <Xml.Serialization.XmlAttribute>
        Public Property AttachmentType As AttachmentTypes

    End Class
End Namespace
