' Asks the user for a target .xls file, writes the given Xceed data grid into it with
' ExcelExporter, then tries to open the containing folder. Any failure, including during the
' dialog or export, is logged rather than thrown to the caller.
Imports Xceed.Wpf.DataGrid.Export
Imports pelnevio.Common.Utilities

Public Class ExcelExportService

    Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger)

    Public Sub DoExport(grid As Xceed.Wpf.DataGrid.DataGridControl)
        Try
            Dim file As String = FileEncryption.ChooseFileToSave("xls Datei|*.xls", "Im Excel Format exportieren", "")
            ' An empty result ends the export before anything is written.
            If file = "" Then Return
            Dim exporter As ExcelExporter = New ExcelExporter(grid)
            exporter.Export(file)
            pelnevio.Common.Utilities.FileHelper.TryOpen(IO.Path.GetDirectoryName(file))
        Catch ex As Exception
            log.Error(ex, "While exporting to Excel")
        End Try
    End Sub

End Class
