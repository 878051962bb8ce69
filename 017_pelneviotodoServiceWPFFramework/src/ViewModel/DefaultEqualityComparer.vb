' Compares view models by their ID alone, so two instances with the same ID count as equal and
' hash alike in sets and dictionaries.
Imports pelnevio.todoService.Common.ViewModel
Namespace ViewModel

Public Class DefaultEqualityComparer(Of T As ViewModelBase)
    Implements IEqualityComparer(Of T)

    Public Overloads Function Equals(x As T, y As T) As Boolean Implements IEqualityComparer(Of T).Equals
        Return x.ID = y.ID
    End Function

    Public Overloads Function GetHashCode(obj As T) As Integer Implements IEqualityComparer(Of T).GetHashCode
        Return obj.ID.GetHashCode
    End Function

End Class

End Namespace
