Imports System.Globalization

''' <summary>
''' Group evaluator for the statistics grids: every item falls into one group without a name, so
''' the grid shows no group headers; SortDescriptions (from the XAML) order the items within it.
''' </summary>
Public Class EmptyGroupEvaluator

    Public ReadOnly Property SortDescriptions As New List(Of Xceed.Wpf.DataGrid.MarkupConfiguration.SortDescription)

    Public Function GroupNameFromItem(item As Object, level As Integer, culture As CultureInfo) As Object
        Return ""
    End Function
End Class
