' A nested object definition with the same "Object" XML root, adding a reference-item path, a
' KeepSorted setting and a dotted path segment.
Imports System.Xml.Serialization

Namespace Definition
<XmlRoot("Object")>
Public Class DefinitionSubObject
    Inherits DefinitionObject

    <XmlAttribute("RefItem")>
    Public Property MainReferenceItemPath As String

    Protected Overrides Function _GetPathSegment() As String
        Return "." & ID
    End Function

    <XMLAttribute()>
    Public Property KeepSorted As String = ""

End Class
End Namespace
