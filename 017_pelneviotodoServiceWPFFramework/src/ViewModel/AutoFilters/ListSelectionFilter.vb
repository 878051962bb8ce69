Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Definition

Namespace ViewModel.AutoFilters
Public Class ListSelectionFilter
    Inherits SelectionFilterBase
    Public Sub New(def As DefinitionFieldBase, provider As IDataGridPropertyProvider, path As PathInfo)
        MyBase.New(def.Choices, provider, path)
        ' Multi-selection applies only to DefinitionIntegerMulti fields. def must not be Nothing.
        _MultiSelection = TypeOf def Is DefinitionIntegerMulti
    End Sub

    ''' <summary>
    ''' Reached only while no choice is selected (a selection sets the expression, which is matched
    ''' instead), so every value passes.
    ''' </summary>
    Public Overrides Function _Match(value As Object) As Boolean
        Return True
    End Function

End Class
End Namespace
