Imports pelnevio.todoService.Common.Import

Public Class CSVImporterTests

    <Fact>
    Public Sub SemicolonFileWithHeaderBecomesRows()
        ' GetTempFileName creates an empty file, which is then overwritten. The file is not
        ' deleted afterwards.
        Dim file = Path.GetTempFileName()
        ' The quoted third field holds a semicolon, and the last row ends with an empty field. The
        ' trailing line break must not add a third row, since two rows are expected.
        IO.File.WriteAllText(file, "Name;Ort;Notiz" & vbCrLf & "Anna;Bonn;""a;b""" & vbCrLf & "Ben;Köln;" & vbCrLf, Text.Encoding.UTF8)
        Dim importer As New CSVImporter()

        ' Setting Filename alone is expected to read the file, because ImporterState is already
        ' DoneReading with no further call.
        importer.Filename = file

        Dim table = importer.DataResult
        Assert.Equal(ImporterStates.DoneReading, importer.ImporterState)
        Assert.Equal({"Name", "Ort", "Notiz"}, table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
        Assert.Equal(2, table.Rows.Count)
        Assert.Equal("a;b", table.Rows(0)("Notiz"))
        Assert.Equal("Köln", table.Rows(1)("Ort"))

        ' A file that cannot be read, here one kept open in another program, leaves no rows of
        ' the earlier one behind.
        Using IO.File.Open(file, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            ' The file is opened with FileShare.None, and the assignment happens inside the Using,
            ' so the importer finds the file locked.
            importer.Filename = file
        End Using
        Assert.Null(importer.DataResult)
    End Sub

    <Fact>
    Public Sub MissingFileGivesFileNotFound()
        Dim importer As New CSVImporter()

        ' A random Guid name under the temp path ensures the file does not exist.
        importer.Filename = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".csv")

        Assert.Equal(ImporterStates.FileNotFound, importer.ImporterState)
        Assert.Null(importer.DataResult)
    End Sub

End Class
