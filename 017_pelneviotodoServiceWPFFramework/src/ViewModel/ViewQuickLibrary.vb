' A plain list library that adds only an XML-named descriptor to the shared object library base.
Imports System.Xml.Serialization
Imports pelnevio.todoService.ViewModel

Namespace ViewModel

Public Class ViewQuickLibrary
    Inherits ViewServiceObjectLibraryBase

    Public Sub New(desc As ViewModelDescriptorBase)
        MyBase.New(desc)
    End Sub

    <XmlType("List")>
    Public Class Descriptor : Inherits LibraryDescriptorBase(Of ViewQuickLibrary) : End Class

End Class
End Namespace
