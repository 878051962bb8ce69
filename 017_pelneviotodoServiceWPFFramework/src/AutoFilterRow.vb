' Builds one AutoFilterCell per grid column by matching the column's FieldName to the provider's
' item properties, with a cell using an empty template as the fallback.
Imports System.Windows
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports NLog
Imports Xceed.Wpf.DataGrid

Public Class AutoFilterRow
    Inherits FunctionRow(Of AutoFilterCell)

    Private Shared ReadOnly log As New LogService(LogManager.GetCurrentClassLogger)

    Public Overrides Function CellRequest(source As IDataGridPropertyProvider, column As ColumnBase) As AutoFilterCell
        Try
            ' Only the first property whose Name equals FieldName is used. Any exception is logged
            ' with the column name, and control falls through to the fallback cell.
            Dim itemProperty As TodoDataGridItemProperty = source.GetDataGridProperties.FirstOrDefault(Function(o) o.Name = column.FieldName)
            If Not itemProperty Is Nothing Then
                Dim cell As AutoFilterCell = New AutoFilterCell(Me.CellTemplate) With {
                    .SourceProperty = itemProperty
                }
                Return cell
            End If
        Catch ex As Exception
            log.Warn(ex, "Could not Make AutoFilterCell for Column {0}", Function() New Object() {column.Name})
        End Try

        Return New AutoFilterCell(New DataTemplate())
    End Function

End Class
