' Grid rows whose cells are produced by subclasses from a view model. FunctionRowBase adds two
' dependency properties, a cell template and a template selector, which subclasses hand to the
' cells they create. FunctionRow caches its data context when it is an IDataGridPropertyProvider.
' The grid's CreateCell calls then pass that provider and the column to CellRequest. Until a
' provider is cached, no cells are made.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports pelnevio.Common.Logging
Imports NLog
Imports Xceed.Wpf.DataGrid

Public MustInherit Class FunctionRowBase
    Inherits Row

    ''' <summary>
    ''' The default DataTemplate is created once, with the metadata, so every row that never sets
    ''' CellTemplate shares that one empty instance.
    ''' </summary>
    Public Shared ReadOnly CellTemplateProperty As DependencyProperty = DependencyProperty.Register(
        "CellTemplate", GetType(DataTemplate), GetType(FunctionRowBase), New PropertyMetadata(New DataTemplate())
    )

    Public Shared ReadOnly CellTemplateSelectorProperty As DependencyProperty = DependencyProperty.Register(
        "CellTemplateSelector", GetType(DataTemplateSelector), GetType(FunctionRowBase), New PropertyMetadata(Nothing)
    )

    Public Property CellTemplate As DataTemplate
        Get
            Return GetValue(CellTemplateProperty)
        End Get
        Set(value As DataTemplate)
            SetValue(CellTemplateProperty, value)
        End Set
    End Property

    Public Property CellTemplateSelector As DataTemplateSelector
        Get
            Return GetValue(CellTemplateSelectorProperty)
        End Get
        Set(value As DataTemplateSelector)
            SetValue(CellTemplateSelectorProperty, value)
        End Set
    End Property

End Class

Public MustInherit Class FunctionRow(Of TCellType As Cell)
    Inherits FunctionRowBase

    Private _ViewSource As ViewModel.IDataGridPropertyProvider

    Private Shared ReadOnly log As New LogService(LogManager.GetCurrentClassLogger)

    Public MustOverride Function CellRequest(source As ViewModel.IDataGridPropertyProvider, column As ColumnBase) As TCellType

    Private Sub FunctionRow_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Any other new value, including Nothing, leaves the previously cached provider in place.
        If (Not e.NewValue Is Nothing AndAlso TypeOf (e.NewValue) Is ViewModel.IDataGridPropertyProvider) Then
            _ViewSource = e.NewValue
        End If
    End Sub

    Protected Overrides Function CreateCell(column As ColumnBase) As Cell
        Try
            If (Not _ViewSource Is Nothing) Then
                Return CellRequest(_ViewSource, column)
            End If
        Catch ex As Exception
            log.Error(ex, "Error Requesting Cell", Nothing)
        End Try

        ' Returned when no provider is cached yet, or after CellRequest throws and the error is
        ' logged.
        Return Nothing
    End Function

    Protected Overrides Function IsValidCellType(cell As Cell) As Boolean
        ' Limits the cells the grid accepts for this row to the subclass's cell type.
        Return TypeOf (cell) Is TCellType
    End Function

End Class
