' Loads a semicolon-separated file with a header row into a DataTable as soon as a file name is
' assigned. It exposes the table and a reading state as observable properties for data binding.
' Setting Filename drives every step: it checks that the file exists, parses it, and updates
' DataResult and ImporterState, each of which raises change notifications through the MVVM Light
' base class.
Imports pelnevio.Common.Logging
Imports NLog
Imports GenericParsing
Imports GalaSoft.MvvmLight

Namespace Import
Public Class CSVImporter
    Inherits ObservableObject



    Private Shared ReadOnly log As LogService = New LogService(LogManager.GetCurrentClassLogger())

    Private _Filename As String
    Public Property Filename As String
        Get
            Return _Filename
        End Get
        Set(ByVal value As String)
            _Filename = value
            ' Parsing runs synchronously inside the setter, so an assignment blocks until the file
            ' is read, and assigning the same name again reloads it.
            LoadFileContent()
        End Set
    End Property


    Private Sub LoadFileContent()
        ' A missing file only changes the state, and DataResult keeps whatever table an earlier
        ' load left.
        If Not IO.File.Exists(_Filename) Then
            ImporterState = ImporterStates.FileNotFound
            Return
        End If
        Try
            ' Fields split on semicolons, the first row supplies the column names, the buffer
            ' holds 4096 * 4 = 16384 characters, and reading stops after 2000 rows.
            Using reader As GenericParserAdapter = New GenericParserAdapter(Filename) With {.ColumnDelimiter = ";"c, .FirstRowHasHeader = True, .MaxBufferSize = 4096 * 4, .MaxRows = 2000}
                DataResult = reader.GetDataTable()
                ImporterState = ImporterStates.DoneReading
            End Using

        Catch ex As Exception
            ' A parse failure is logged and clears the previous table, so no stale rows are used.
            log.Warn(ex, "Error while loading File content")
            DataResult = Nothing
            ImporterState = ImporterStates.Idle
        End Try
    End Sub


    Private _DataResult As DataTable
    Public Property DataResult As DataTable
        Get
            Return _DataResult
        End Get
        Set(ByVal value As DataTable)
            ' MVVM Light's Set stores the value and raises PropertyChanged only when the value
            ' differs from the current one.
            MyBase.Set(Of DataTable)(Function() DataResult, _DataResult, value)
        End Set
    End Property


    Private _ImporterState As ImporterStates = ImporterStates.Idle
    Public Property ImporterState As ImporterStates
        Get
            Return _ImporterState
        End Get
        Set(value As ImporterStates)
            MyBase.Set(Of ImporterStates)(Function() ImporterState, _ImporterState, value)
        End Set
    End Property


End Class
End Namespace
