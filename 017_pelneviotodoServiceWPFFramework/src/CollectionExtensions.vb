Imports System.Runtime.CompilerServices

''' <summary>
''' RemoveAll for collections that lack it (SubObjectGridView: SortDescriptionCollection).
''' </summary>
Public Module CollectionExtensions

    ''' <summary>
    ''' Removes every item that matches; returns how many were removed.
    ''' </summary>
    <Extension>
    Public Function RemoveAll(Of T)(items As ICollection(Of T), match As Func(Of T, Boolean)) As Integer
        Dim matching = items.Where(match).ToList()
        For Each item In matching
            items.Remove(item)
        Next
        Return matching.Count
    End Function

End Module
