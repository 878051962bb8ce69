' Gives each value type the members that filter expressions may call, plus a shared emptiness
' test.
Namespace ViewModel.AutoFilters.Wrappers
Public MustInherit Class FilterValueWrapperBase(Of TValue)
    Inherits FilterValueWrapperBase

    Protected _Value As TValue
    Public ReadOnly Property Value As TValue
        Get
            Return _Value
        End Get
    End Property

    Public Sub New(v As TValue)
        _Value = v
    End Sub

End Class
Public MustInherit Class FilterValueWrapperBase
    Friend MustOverride Function _IsEmpty() As Boolean
    Public Function IsEmpty() As Boolean
        Return _IsEmpty()
    End Function
    ''' <summary>
    ''' Checked in order. Nothing yields the shared NullFilterWrapper, and both Integer and Long
    ''' become an IntegerFilterWrapper holding a Long. Any other type throws, and
    ''' FilterViewBase._MatchExpression turns that into no match.
    ''' </summary>
    Public Shared Function Wrap(value As Object) As FilterValueWrapperBase
        If value Is Nothing Then Return NullFilterWrapper.Instance
        If TypeOf value Is String Then Return New StringFilterWrapper(value)
        If TypeOf value Is Date Then Return New DateFilterWrapper(value)
        If TypeOf value Is Integer OrElse TypeOf value Is Long Then Return New IntegerFilterWrapper(value)
        If TypeOf value Is IEnumerable(Of DefinitionChoiceBase) Then Return New MultiChoiceWrapper(value)
        If TypeOf value Is IEnumerable(Of ViewServiceObject) Then Return New ReferenceWrapper(value)
        Throw New ArgumentException(String.Format("Type {0} not found", value.GetType.FullName))
    End Function
End Class
End Namespace
