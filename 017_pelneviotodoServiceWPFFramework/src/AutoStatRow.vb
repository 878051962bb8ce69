' Builds the statistics cell for each grid column from the provider's StatFunctions. The first
' function whose SourcePropertyName equals the column's FieldName supplies the cell's result
' property and field, and the row's template selector renders the cell.
Imports pelnevio.Common.Logging
Imports NLog
Imports Xceed.Wpf.DataGrid
Imports Xceed.Wpf.DataGrid.Stats

Public Class AutoStatRow
    Inherits FunctionRow(Of StatCell)

    Private Shared ReadOnly log As New LogService(LogManager.GetCurrentClassLogger)

    Public Overrides Function CellRequest(source As ViewModel.IDataGridPropertyProvider, column As ColumnBase) As StatCell
        Try
            Dim st As StatFunction = source.StatFunctions.FirstOrDefault(Function(sf) sf.SourcePropertyName = column.FieldName)
            If (Not st Is Nothing) Then
                Dim cell = New StatCell() With {
                    .ResultPropertyName = st.ResultPropertyName
                    }
                cell.FieldName = st.SourcePropertyName
                cell.ContentTemplateSelector = Me.CellTemplateSelector
                Return cell
            End If
        Catch ex As Exception
            log.Error(ex, "Error while Creating AutoStatCell", Nothing)
        End Try

        ' Reached when no function matches or after a logged error, so the column gets an empty
        ' StatCell.
        Return New StatCell()
    End Function
End Class
