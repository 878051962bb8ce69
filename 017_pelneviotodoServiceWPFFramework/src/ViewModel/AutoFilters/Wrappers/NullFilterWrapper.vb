' Single shared wrapper for Nothing, created on first use. It is always empty, and its date tests
' always return False, so a date expression rejects rows whose value is missing.
Namespace ViewModel.AutoFilters.Wrappers
Public Class NullFilterWrapper
    Inherits FilterValueWrapperBase

    Private Shared _Instance As NullFilterWrapper
    Private Sub New()

    End Sub
    Public Shared ReadOnly Property Instance As NullFilterWrapper
        Get
            If _Instance Is Nothing Then _Instance = New NullFilterWrapper
            Return _Instance
        End Get
    End Property

    Public Function Between(dateLower As String, dateHigher As String) As Boolean
        Return False
    End Function
    Public Function Before(dateHigher As String) As Boolean
        Return False
    End Function
    Public Function After(dateLower As String) As Boolean
        Return False
    End Function

    Friend Overrides Function _IsEmpty() As Boolean
        Return True
    End Function
End Class
End Namespace
