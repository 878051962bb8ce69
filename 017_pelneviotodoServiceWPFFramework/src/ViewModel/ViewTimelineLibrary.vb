' Object library shown with a calendar icon. Its descriptor serializes as Timeline, and
' AlwaysShowDetails is written as an XML attribute that defaults to False.
Imports pelnevio.todoService.ViewModel

Namespace ViewModel
Public Class ViewTimelineLibrary
    Inherits ViewSubObjectLibrary


    Public Sub New(desc As ViewModelDescriptorBase)
        MyBase.New(desc)
    End Sub
    Protected Overrides Function _GetDisplayIcon() As String
        Return "calendar-week"
    End Function

    <Xml.Serialization.XmlType("Timeline")>
    Public Class Descriptor
        Inherits LibraryDescriptorBase(Of ViewTimelineLibrary)
        Public Sub New()
            AlwaysShowDetails = False
        End Sub
        <Xml.Serialization.XmlAttribute>
        Public Property AlwaysShowDetails As Boolean
    End Class

End Class
End Namespace
