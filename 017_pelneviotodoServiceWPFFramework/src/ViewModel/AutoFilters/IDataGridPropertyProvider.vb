' Gives filter views a grid's auto-filter and sort descriptions, and reports property changes.
Imports System.ComponentModel

Namespace ViewModel.AutoFilters
    Public Interface IDataGridPropertyProvider
        Inherits INotifyPropertyChanged
        ReadOnly Property FilterManager As AutoFilter
        ReadOnly Property SortDescriptions As SortDescriptionCollection
    End Interface
End Namespace
