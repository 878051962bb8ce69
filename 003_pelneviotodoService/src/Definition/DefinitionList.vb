' Collects definitions, and Add rejects with an ArgumentException any item whose ID matches one
' already present.
Namespace Definition
    Public Class DefinitionList
        Inherits List(Of DefinitionBase)

        Public Overloads Sub Add(item As DefinitionBase)
            For Each d As DefinitionBase In Me
                If d.ID = item.ID Then
                    Throw New ArgumentException($"Item with id {item.ID} was already added")
                End If
            Next

            MyBase.Add(item)
        End Sub

    End Class
End Namespace
