' Filter cell that holds the grid item property its column filters. The constructor sets the
' filter editor template, which AutoFilterRow supplies when it builds each cell.
Imports System.Windows
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports Xceed.Wpf.DataGrid

Public Class AutoFilterCell
    Inherits FilterCell

    Private _SourceProperty As TodoDataGridItemProperty

    Public Property SourceProperty As TodoDataGridItemProperty
        Get
            Return _SourceProperty
        End Get
        Set(value As TodoDataGridItemProperty)
            _SourceProperty = value
        End Set
    End Property

    Public Sub New(dt As DataTemplate)
        Me.FilterEditorTemplate = dt
    End Sub
End Class
