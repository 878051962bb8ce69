' Customer library view that only forwards its descriptor to ViewSubObjectLibrary; its nested
' Descriptor serializes to XML under the type name "Library".
Imports pelnevio.todoService.ServiceModel
Imports pelnevio.todoService.ViewModel

Namespace ViewModel
Public Class ViewCustomerLibrary
    Inherits ViewSubObjectLibrary
    Public Sub New(desc As ViewModelDescriptorBase)
        MyBase.New(desc)
    End Sub

    <Xml.Serialization.XmlType("Library")>
    Public Class Descriptor
        Inherits LibraryDescriptorBase(Of ViewCustomerLibrary)
    End Class

End Class
End Namespace
