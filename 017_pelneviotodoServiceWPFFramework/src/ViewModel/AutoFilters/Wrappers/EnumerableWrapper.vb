' Wraps a collection for expressions. Has is true when any element matches and HasNot when none
' does, so an empty collection gives Has False and HasNot True. The integer overloads compare
' through ToString, so Has(3) looks for "3". Option Compare Text makes string equality
' case-insensitive, so a MultiChoiceWrapper matches ChoiceValue "abc" against Has("ABC").
Option Compare Text

Namespace ViewModel.AutoFilters.Wrappers
Public MustInherit Class EnumerableWrapper(Of T)
    Inherits FilterValueWrapperBase(Of IEnumerable(Of T))


    Friend Overrides Function _IsEmpty() As Boolean
        Return Not Value.Any
    End Function

    Public Sub New(v As IEnumerable(Of T))
        MyBase.New(v)
    End Sub

    Friend MustOverride Function _MatchSingleValue(x As T, c As String) As Boolean

    Public Function Has(c As Integer) As Boolean
        Return Has(c.ToString)
    End Function
    Public Function Has(c As String) As Boolean
        Return Value.Any(Function(x) _MatchSingleValue(x, c))
    End Function
    Public Function HasNot(c As Integer) As Boolean
        Return HasNot(c.ToString)
    End Function
    Public Function HasNot(c As String) As Boolean
        Return Value.All(Function(choice) Not _MatchSingleValue(choice, c))
    End Function
End Class

Public Class MultiChoiceWrapper
    Inherits EnumerableWrapper(Of DefinitionChoiceBase)

    Public Sub New(v As IEnumerable(Of DefinitionChoiceBase))
        MyBase.New(v)
    End Sub

    Friend Overrides Function _MatchSingleValue(x As DefinitionChoiceBase, c As String) As Boolean
        Return x.ChoiceValue = c
    End Function
End Class
End Namespace
