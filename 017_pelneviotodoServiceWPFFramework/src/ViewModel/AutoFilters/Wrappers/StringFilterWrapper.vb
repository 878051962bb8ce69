' Wraps text for expressions. Option Compare Text makes IsLike case-insensitive: "Abc" Like "a*"
' is True. CompareNoWhitespace removes spaces only from the value before its contains test.
Option Compare Text

Namespace ViewModel.AutoFilters.Wrappers
Public Class StringFilterWrapper
    Inherits FilterValueWrapperBase(Of String)


    Public Sub New(v As String)
        MyBase.New(v)
    End Sub

    Public Function IsLike(contained As String) As Boolean
        Return _Value Like contained
    End Function

    Public Function CompareNoWhitespace(compare As String) As Boolean
        Return _Value.Replace(" ", "").ToLower.Contains(compare.ToLower)
    End Function

    Friend Overrides Function _IsEmpty() As Boolean
        Return _Value.Trim = ""
    End Function
End Class
End Namespace
