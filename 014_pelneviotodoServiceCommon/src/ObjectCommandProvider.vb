''' <summary>
''' Wraps a list of definition commands for XML serialization as Command elements under a
''' UserCommandCollection root; the getter creates an empty list on demand, never returning Nothing.
''' </summary>
<Serializable()>
<Xml.Serialization.XmlRoot("UserCommandCollection")>
Public Class ObjectCommandProvider
    Private _Items As List(Of Definition.DefinitionCommand)

    <Xml.Serialization.XmlElement("Command", GetType(Definition.DefinitionCommand))>
    Public Property Items As List(Of Definition.DefinitionCommand)
        Get
            If _Items Is Nothing Then _Items = New List(Of Definition.DefinitionCommand)
            Return _Items
        End Get
        Set(value As List(Of Definition.DefinitionCommand))
            _Items = value
        End Set
    End Property
End Class
