' Defines three specialised grid properties: the fixed actions column bound to the whole row,
' read-only internal fields, and read-only function fields. Each constructor lets the base store
' the path and provider, then sets ValuePath, Name, DataType and IsReadOnly.
Imports System.Linq.Expressions
Imports GalaSoft.MvvmLight
Imports pelnevio.Common.Annotations
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.Enums
Imports pelnevio.todoService.FieldDefinitions
Imports pelnevio.todoService.Syrenia
Imports pelnevio.todoService.WPFFramework.ViewModel.AutoFilters
Imports IDataGridCommon

Namespace ViewModel
    Public Class TodoDataGridItemMainProperty
        Inherits TodoDataGridItemProperty


        Public Sub New(provider As IDataGridPropertyProvider)
            MyBase.New(Nothing, provider)
            ' A ValuePath of "." binds the column to the row object itself, typed as
            ' LibraryRowWrapper, instead of to one of its fields.
            Me.ValuePath = "."
            Me.DataType = GetType(LibraryRowWrapper)
            Me.IsReadOnly = True
            Me.Name = "objectActions"

            Me._Label = "Aktionen"
            ' -1000 lies far below the default Order of 0, so this column ranks ahead of any
            ' property left at 0 when sorted by Order.
            Me._Order = -1000

            ' Because _FilterView is set here, the base FilterView getter returns this
            ' FilterManager and never reaches its PathInfo checks. That matters because this
            ' property's PathInfo is Nothing.
            Me._FilterView = New AutoFilters.FilterManager(provider)

        End Sub

        Public Overrides Function GetColumn() As Xceed.Wpf.DataGrid.Column
            Dim baseColumn = MyBase.GetColumn

            ' Uses a fixed narrow width and turns off filtering, grouping and sorting, because the
            ' column shows row actions, not a field value.
            baseColumn.Width = 50
            baseColumn.AllowAdvancedFilter = False
            baseColumn.AllowAutoFilter = False
            baseColumn.AllowGroup = False
            baseColumn.AllowSort = False

            Return baseColumn
        End Function

        Sub OnPropertyChanged(x As String)

        End Sub

    End Class

    Public Class TodoInternalProperty
        Inherits TodoDataGridItemProperty

        Public Sub New(provider As IDataGridPropertyProvider, pathinfo As PathInfo, type As Type)
            MyBase.New(pathinfo, provider)

            Me.ValuePath = Me.PathInfo.FieldDescription.GetPropertyPath
            Me.Name = pathinfo.FieldDescription.FieldID
            Me.IsReadOnly = True
            Me.DataType = type
        End Sub
    End Class

    ''' <summary>
    ''' Represents a property of a todo to insert into the 
    ''' datagrid.
    ''' </summary>
    Public Class TodoDataGridItemFleeProperty
        Inherits TodoDataGridItemProperty

        Public Sub New(pathinfo As PathInfo, provider As IDataGridPropertyProvider)
            MyBase.New(pathinfo, provider)
            ValuePath = pathinfo.FieldDescription.GetPropertyPath
            ' The cast requires a FunctionFieldDescription and throws InvalidCastException for any
            ' other description. Its match path becomes Name, which MatchesPath compares against.
            Name = CType(pathinfo.FieldDescription, FunctionFieldDescription).GetMatchPath
            IsReadOnly = True
            DataType = GetType(ObservableValueBase)
        End Sub
    End Class

End Namespace
