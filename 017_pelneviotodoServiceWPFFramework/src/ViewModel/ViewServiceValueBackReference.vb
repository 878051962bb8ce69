' Back reference with no source property that only records which definition, path and value to
' search for.
Namespace ViewModel
Public Class ViewServiceValueBackReference
    Inherits ViewServiceValueObjectReference
    Public Sub New(def As String, path As String, id As String)
        MyBase.New(Nothing)
        Me._DefinitionToLookAt = def
        Me._PathToLookIn = path
        Me._ValueToLookFor = id
    End Sub

End Class
End Namespace
