' Filter with no provider or path whose own match lets every value through.
Imports pelnevio.todoService.Common

Namespace ViewModel.AutoFilters
Public Class NoFilter
    Inherits FilterViewBase

    Public Sub New()
        MyBase.New(Nothing, Nothing)
    End Sub

    Public Overrides Function _Match(value As Object) As Boolean
        Return True
    End Function
End Class
End Namespace
