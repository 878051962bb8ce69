' Serves as a library whose rows are a given set of existing view objects rather than loaded
' records. The loader is switched off, and each object is wrapped in a LibraryRowWrapper owned by
' this library.
Imports pelnevio.todoService.ServiceModel
Imports pelnevio.todoService.ViewModel
Imports Newtonsoft.Json
Imports System.Xml.Serialization

Namespace ViewModel
    Public Class ViewReferenceFieldLibrary
        Inherits ViewSubObjectLibrary

        Public Sub New(ByVal existingObjects As IEnumerable(Of ViewServiceObject), ByVal context As WorkspaceContext, ByVal desc As ViewModelDescriptorBase)
            MyBase.New(desc)
            _NoLoader = True
            ' Select is lazy, so every enumeration of _SourceObjects wraps the objects again and
            ' yields new wrapper instances.
            _SourceObjects = existingObjects.Select(Function(O) New LibraryRowWrapper(O, False, Me))
        End Sub

        Private _SourceObjects As IEnumerable(Of LibraryRowWrapper)

        Protected Overrides Function _GetObjectsOverride() As IEnumerable(Of LibraryRowWrapper)
            Return _SourceObjects
        End Function
    End Class
End Namespace
