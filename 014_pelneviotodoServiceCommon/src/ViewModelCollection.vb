' A serializable list of view-model descriptors, registered with XMLHelper together with the
' descriptor base type.
Imports pelnevio.todoService.ViewModel
Imports pelnevio.Common.Utilities

<Serializable>
Public Class ViewModelCollection
    Inherits List(Of ViewModelDescriptorBase)

    Shared Sub New()
        XMLHelper.Register(Of ViewModelCollection)(GetType(ViewModelDescriptorBase))
    End Sub

End Class
