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
    ''' <summary>
    ''' The text a user types into a number column (InputTextFilterBase writes IsLike): the number's
    ''' digits matched as a Like pattern, so "42" keeps 42 and "4*" the numbers starting with 4.
    ''' </summary>
    Public Function IsLike(pattern As String) As Boolean
        Return Value.ToString(Globalization.CultureInfo.InvariantCulture) Like pattern
    End Function
End Class
End Namespace
