' Timeline library that adds nothing beyond the timeline behaviour. Its descriptor serializes
' under the XML type name SimpleTimeline.
Imports System.Xml.Serialization
Imports pelnevio.todoService.ViewModel

Namespace ViewModel
Public Class ViewSimpleTimelineLibrary
    Inherits ViewTimelineLibrary


    Public Sub New(desc As ViewModelDescriptorBase)
        MyBase.New(desc)
    End Sub

    <XmlType("SimpleTimeline")>
    Public Class Descriptor
        Inherits LibraryDescriptorBase(Of ViewSimpleTimelineLibrary)
    End Class

End Class
End Namespace
