''' <summary>
''' Holds an XML-serialized role string and a flags mask of access kinds. A new instance starts with
''' Full, whose value 255 sets every defined bit.
''' </summary>
Public Class AccessRight
    Implements IRoleProvider

    Public Sub New()
        Access = AccessTypes.Full
    End Sub

    <Xml.Serialization.XmlAttribute>
    Public Property Roles As String _
            Implements IRoleProvider.Roles

    <Xml.Serialization.XmlAttribute>
    Public Property Access As AccessTypes

    <Flags>
    Public Enum AccessTypes
        None = 0
        Create = 1
        Read = 2
        Write = 4
        Use = 8
        Full = 255
    End Enum
End Class
