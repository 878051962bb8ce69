' Declares an abstract filter view whose only member is a constructor that passes the property
' provider and path on to FilterViewBase.
Imports GalaSoft.MvvmLight.Command
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.FieldDefinitions
Imports pelnevio.todoService.Syrenia.Expressions
Imports IDataGridCommon

Namespace ViewModel.AutoFilters
    Public MustInherit Class StaticSelectionFilterView
        Inherits FilterViewBase
        Public Sub New(provider As IDataGridPropertyProvider, path As PathInfo)
            MyBase.New(provider, path)
        End Sub

    End Class
End Namespace
