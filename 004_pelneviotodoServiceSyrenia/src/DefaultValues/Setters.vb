' Maps a Define XML root of Set elements to a list, where each Set has its path in attribute p and
' its value as element text.
Imports System.Xml.Serialization

Namespace DefaultValues
Public Class Setter
    <XmlAttribute("p")>
    Public Property Path As String

    <XmlText>
    Public Property Value As String
End Class

<XmlRoot("Define")>
Public Class Setters
    Private _Items As List(Of Setter)

    <XmlElement("Set", GetType(Setter))>
    Public Property Items As List(Of Setter)
        Get
            ' The list is created on first read, so code that adds to Items never meets a null
            ' list.
            If _Items Is Nothing Then _Items = New List(Of Setter)
            Return _Items
        End Get
        Set(value As List(Of Setter))
            _Items = value
        End Set
    End Property
End Class
End Namespace
