' Wraps a date for filter expressions. Between, Before and After pass their string bounds to the
' Date extension methods from the imported utilities, and Date.MinValue counts as empty.
Imports pelnevio.Common.Utilities

Namespace ViewModel.AutoFilters.Wrappers
Public Class DateFilterWrapper
    Inherits FilterValueWrapperBase(Of Date)

    Public Sub New(v As Date)
        MyBase.New(v)
    End Sub
    Friend Overrides Function _IsEmpty() As Boolean
        Return _Value = Date.MinValue
    End Function

    Public Function Between(dateLower As String, dateHigher As String) As Boolean
        Return Value.Between(dateLower, dateHigher)
    End Function
    Public Function Before(dateHigher As String) As Boolean
        Return Value.Before(dateHigher)
    End Function
    Public Function After(dateLower As String) As Boolean
        Return Value.After(dateLower)
    End Function
End Class
End Namespace
