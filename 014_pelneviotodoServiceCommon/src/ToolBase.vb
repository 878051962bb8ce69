' Serializable tool description whose Content is left out of XML serialization.
Imports pelnevio.imDefinition

<Serializable>
Public Class ToolBase

    Public Property Title As String

    Public Property IconName As String

    Public Property Fullscreen As Boolean

    <Xml.Serialization.XmlIgnore>
    Public Property Content As Object

End Class
