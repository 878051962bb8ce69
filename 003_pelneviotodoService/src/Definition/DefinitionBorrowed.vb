Imports pelnevio.todoService.Enumerations
Imports pelnevio.todoService.Syrenia.Expressions
Imports Newtonsoft.Json.Linq

Namespace Definition
    ''' <summary>
    ''' The Definition of a Field borrowed from elsewhere.
    ''' </summary>
    <Xml.Serialization.XmlRoot("Field")> _
    <Xml.Serialization.XmlType("Borrowed")>
    Public Class DefinitionBorrowed
        Inherits DefinitionFieldBase

        ''' <summary>
        ''' The field this field is borrowed from.
        ''' </summary>
        ''' <remarks>This is expected to be a fully qualified name (xxx/yyy/zzz).</remarks>
        <Xml.Serialization.XmlAttribute()> _
        Public Property From As String

        ''' <summary>
        ''' Uses the Arbitrary data type and starts read-only, because the value belongs to the
        ''' field named by From and is not edited here.
        ''' </summary>
        Public Sub New()
            MyBase.New(FrameworkDataTypes.Arbitrary)
            _IsReadOnly = True
        End Sub

        ' The value is untyped: it is kept, stored and shown as it comes.
        Public Overrides Function SerializeToString(value As Object) As String
            If value Is Nothing Then Return ""
            Return value.ToString()
        End Function

        Protected Overrides Function _DeSerializeFromJToken(token As JToken) As Object
            Return token.ToObject(Of Object)()
        End Function

        Protected Overrides Function _FormatValue(value As Object) As String
            Return value.ToString()
        End Function

        Protected Overrides Function _Match(objectValue As Object, withValue As String, matchType As MatchTypes, matchOptions As MatchOptions) As Boolean
            If objectValue Is Nothing Then Return False
            Return MatchBase.MatchString(objectValue.ToString, withValue, matchType, matchOptions)
        End Function

    End Class
End Namespace
