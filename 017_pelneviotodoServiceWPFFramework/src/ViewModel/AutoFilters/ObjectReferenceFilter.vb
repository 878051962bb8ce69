' Defines a multi-select filter over object references whose choices come from loaded values.
' GotValue accepts only a ComparableCollection of service objects and adds one choice for each
' item.
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.Syrenia.Expressions

Namespace ViewModel.AutoFilters
    Public Class ObjectReferenceFilter
        Inherits SelectionFilterBase

        Public Sub New(provider As IDataGridPropertyProvider, path As PathInfo)
            MyBase.New(provider, path)

            ' Asks for values, allows more than one choice, and compares values as strings.
            _NeedsValues = True
            _MultiSelection = True
            _AsString = True
        End Sub

        Public Overrides Sub GotValue(v As Object)
            ' A missing value, or a value of any other type, adds no choices.
            If v Is Nothing Then
                Return
            End If

            Dim cc As ComparableCollection(Of ViewServiceObject, String) = TryCast(v, ComparableCollection(Of ViewServiceObject, String))

            If cc IsNot Nothing Then
                For Each item In cc
                    AddChoice(item.ToChoice)
                Next
            End If
        End Sub

        Public Overrides Function _Match(value As Object) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
