Namespace ViewModel.AutoFilters.Wrappers
''' <summary>
''' Integer and Long cells are both held as Long. A value of 0 counts as empty, so zero and a
''' missing number look the same to IsEmpty.
''' </summary>
Public Class IntegerFilterWrapper
    Inherits FilterValueWrapperBase(Of Int64)
    Public Sub New(v As Long)
        MyBase.New(v)
    End Sub
    Friend Overrides Function _IsEmpty() As Boolean
        Return _Value = 0
    End Function

    Public Function MoreThan(c As Long) As Boolean
        Return Value > c
    End Function
    Public Function LessThan(c As Long) As Boolean
        Return Value < c
    End Function
    Public Function [Is](c As Long) As Boolean
        Return Value = c
    End Function
    Public Function [IsNot](c As Long) As Boolean
        Return Value <> c
    End Function
End Class
End Namespace
