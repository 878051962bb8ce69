' Date value for a date-time definition, held as a nullable Date with Nothing passed as the base's
' second argument.
Namespace ViewModel
Public Class ViewServiceValueDate
    Inherits ViewServiceValueBaseDirect(Of Date?, Definition.DefinitionDateTime)

    Public Sub New(SourceViewProperty As ViewServiceProperty)
        MyBase.New(SourceViewProperty, Nothing)
    End Sub

End Class
End Namespace
