' Base for nodes that compare a value found at a path. The subclass constructor sets the match
' type, and matching passes the path, value, type and options to the subject.
Imports System.Xml.Serialization

Namespace Expressions
Public MustInherit Class MatchPathBase
    Inherits MatchBase

    Protected Sub New(matchType As MatchTypes)
        ' MatchType is XML-ignored, so after deserialization this constructor is its only source.
        Me.MatchType = matchType
    End Sub


    <XmlAttribute("p")>
    Public Property Path As String

    <XmlAttribute("direct")>
    Public Property DirectPath As String

    Public Shared Function MakeNew(Of T As MatchPathBase)(path As String, value As String) As T
        ' T needs a public parameterless constructor, or CreateInstance throws at run time.
        Dim o = Activator.CreateInstance(Of T)()
        o.Path = path
        o.TextValue = value
        Return o
    End Function

    <XmlIgnore>
    Public Property MatchType As MatchTypes

    Protected Overrides Function _Match(subject As IBoolMatchable) As Task(Of Boolean)
        Return subject.MatchValueAsync(Path, Value, MatchType, Options)
    End Function
End Class
End Namespace
