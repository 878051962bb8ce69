' Holds a compiled definition as an XML string plus title, comment, version and compile date. It
' turns that XML into a DefinitionCollection only when first asked.
Imports System.Reflection
Imports pelnevio.todoService.Definition

<Serializable>
Public Class CompiledDefinition
    Public Property CompileDate As Date

    Public Property Comment As String

    Public Property Title As String

    Public Property StringVersion As String
        Get
            ' Both an unset (Nothing) and an empty version compare equal to "" in VB, so either
            ' reads back as the default.
            If _StringVersion = "" Then _StringVersion = "0.0.1"
            Return _StringVersion
        End Get
        Set(value As String)
            _StringVersion = value
        End Set
    End Property
    Private _StringVersion As String

    Public Property XMLBody As String
    Private _Deserialized As DefinitionCollection
    Public Function GetDefinition(assemblies As IEnumerable(Of Assembly)) As DefinitionCollection
        ' The first call deserializes XMLBody and keeps the result. Later calls return that cached
        ' result and ignore both their assemblies argument and any new XMLBody.
        If _Deserialized Is Nothing Then
            _Deserialized = DefinitionBase.Deserialize(Of DefinitionCollection)(XMLBody, assemblies)
        End If
        Return _Deserialized
    End Function

End Class
