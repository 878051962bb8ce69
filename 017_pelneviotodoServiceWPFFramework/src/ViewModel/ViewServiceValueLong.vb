' Exposes an integer field directly as a Long, with 0 as the fallback value.
Imports pelnevio.todoService.Common.ViewModel

Namespace ViewModel
Public Class ViewServiceValueLong
    Inherits ViewServiceValueBaseDirect(Of Long, Definition.DefinitionInteger)

    Public Sub New(SourceViewProperty As ViewServiceProperty)
        MyBase.New(SourceViewProperty, 0)
    End Sub

End Class
End Namespace
