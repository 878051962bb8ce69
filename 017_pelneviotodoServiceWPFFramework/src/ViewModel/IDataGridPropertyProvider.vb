' Contract a data grid relies on for its column properties, grouping, statistics, search and
' filtering. FilterManager holds the auto-filter state, while FilterHandler and SetupHandler let
' callers plug in refresh and library-setup behaviour. RequestPropertiesAsync loads extra
' properties on demand.
Imports System.ComponentModel
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.WPFFramework.ViewModel.AutoFilters
Imports pelnevio.todoService.Common.ViewModel
Imports Xceed.Wpf.DataGrid.Stats

Namespace ViewModel

Public Interface IDataGridPropertyProvider


    ReadOnly Property GetDataGridProperties As IEnumerable(Of TodoDataGridItemProperty)

    Function GetGroupDescription(field As String) As GroupDescription

    ReadOnly Property StatFunctions As IList(Of StatFunction)

    ''' <summary>
    ''' Builds a reusable predicate from a search pattern, whereas Filter tests one item directly.
    ''' </summary>
    Function SearchFilter(search As SearchPattern) As Predicate(Of Object)
    Function Filter(o As Object) As Boolean

    ReadOnly Property FilterManager As AutoFilter
    ''' <summary>
    ''' valueFeedback is optional and can receive values as they arrive.
    ''' </summary>
    Function RequestPropertiesAsync(properties As IEnumerable(Of String), Optional valueFeedback As Action(Of Object) = Nothing) As Task



    Property FilterHandler As IRefreshable
    Property SetupHandler As ILibrarySetupHandler

End Interface

End Namespace
