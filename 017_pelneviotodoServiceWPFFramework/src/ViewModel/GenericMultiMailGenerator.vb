' Mail generator for arbitrary items; each item is cast lazily to ITextScriptable during
' enumeration and fails there if it does not implement it.
Imports pelnevio.todoService.Common

Namespace ViewModel
Public Class GenericMultiMailGenerator
    Inherits ViewMultiMailGenerator(Of ITextScriptable)

    Public Sub New(sourceItems As IEnumerable(Of Object))
        MyBase.New(sourceItems.Select(Function(Item) CType(Item, ITextScriptable)))

    End Sub

End Class
End Namespace
