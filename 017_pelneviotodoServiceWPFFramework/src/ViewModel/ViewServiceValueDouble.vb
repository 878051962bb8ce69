' Double value for a float definition, with 0.0 passed as the base's second argument.
Namespace ViewModel
Public Class ViewServiceValueDouble
    Inherits ViewServiceValueBaseDirect(Of Double, Definition.DefinitionFloat)

    Public Sub New(SourceViewProperty As ViewServiceProperty)
        MyBase.New(SourceViewProperty, 0.0)
    End Sub
End Class
End Namespace
