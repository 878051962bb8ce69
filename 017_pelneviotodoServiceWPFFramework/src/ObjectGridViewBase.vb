' Base control for grids bound to an IDataGridPropertyProvider data context, combining search,
' filtering, sorting, column setup, settings and Excel export. Subclasses supply the
' CollectionViewSource, the view built on it and the column rectification. The view is built
' lazily on first access. Columns are rectified when the template supplies the grid, and again at
' view creation if the grid already exists. A search stores its pattern and refreshes the view.
' Sorting is intercepted: the provider loads the column's values first, and CommitSorting then
' applies the sort on the UI thread.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.CommandWpf
Imports GalaSoft.MvvmLight.Threading
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports pelnevio.todoService.WPFFramework.ViewModel.AutoFilters
Imports NLog
Imports Xceed.Wpf.DataGrid
Imports Xceed.Wpf.DataGrid.Export
Imports Xceed.Wpf.DataGrid.Settings
Imports Xceed.Wpf.DataGrid.Views

Public MustInherit Class ObjectGridViewBase
    Inherits Control
    Implements ISearchable
    Implements IRefreshable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Last pattern passed to TriggerSearch; Nothing until a search runs.
    ''' </summary>
    Protected CurrentSearchPattern As SearchPattern = Nothing
    ''' <summary>
    ''' Set only by the two-argument TriggerSearch overload; empty until that overload is called.
    ''' </summary>
    Protected SearchToken As String = ""

#Region "INotifyPropertyChanged"
    Public Event SearchCompleted As ISearchable.SearchCompletedEventHandler Implements ISearchable.SearchCompleted
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region "Searchable"

    Public Sub SearchFor(text As String)
        TriggerSearch(New SearchPattern() With {.UserProvidedSearchText = text})
    End Sub

    Public Sub Filter(path As String, expression As String, isStatic As Boolean)
        FilterManager.SetFilter(path, expression, False)
    End Sub

    ''' <summary>
    ''' DirectCast throws when the data context is not a provider, and that case returns Nothing, as
    ''' does an unset data context.
    ''' </summary>
    Public ReadOnly Property Provider As ViewModel.IDataGridPropertyProvider
        Get
            Try
                Return DirectCast(Me.DataContext, ViewModel.IDataGridPropertyProvider)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when there is no provider, because the member access then throws and the
    ''' exception is caught.
    ''' </summary>
    Public ReadOnly Property FilterManager As AutoFilters.AutoFilter
        Get
            Try
                Return Provider.FilterManager
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The pattern is stored before the refresh, so anything evaluated during the refresh sees it.
    ''' Reading DataGridCollectionView builds the view on first use; if that yields Nothing, only
    ''' the pattern is stored.
    ''' </summary>
    Public Sub TriggerSearch(SearchOptions As SearchPattern) Implements ISearchable.TriggerSearch
        CurrentSearchPattern = SearchOptions
        If Not DataGridCollectionView Is Nothing Then
            DataGridCollectionView.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' The token is set first, so it is already in place when the search refreshes the view.
    ''' </summary>
    Public Sub TriggerSearch(SearchOptions As SearchPattern, token As String) Implements ISearchable.TriggerSearch
        SearchToken = token
        TriggerSearch(SearchOptions)
    End Sub

    Public Sub OnRegister(service As ISearchService) Implements ISearchable.OnRegister
        'do nothing
    End Sub

#End Region

    Private Shared ReadOnly log As New LogService(LogManager.GetCurrentClassLogger)

    Private _ID As String

    Public ReadOnly Property ID As String
        Get
            Return _ID
        End Get
    End Property

    Public Sub New()
        ' Each instance gets a fresh GUID string as its ID.
        _ID = Guid.NewGuid.ToString()
    End Sub

    Protected MustOverride Function MakeDataGridCollectionView(source As CollectionViewSource) As ICollectionView
    Private _DataGridCollectionView As ICollectionView

    ''' <summary>
    ''' Built on first read. A failure is logged and whatever has been assigned so far, possibly
    ''' Nothing, is returned. Later reads try again while the field is still Nothing.
    ''' </summary>
    Public ReadOnly Property DataGridCollectionView As ICollectionView
        Get
            Try
                If _DataGridCollectionView Is Nothing Then
                    _MakeDataGridCollectionView()
                End If

            Catch ex As Exception
                log.Warn(ex, "Error Getting DataGridCollectionView", Nothing)
            End Try
            Return _DataGridCollectionView
        End Get
    End Property

    Protected _ViewSource As CollectionViewSource
    Protected MustOverride Function MakeDataGridCollectionViewSource() As CollectionViewSource

    Private Sub _MakeDataGridCollectionView()
        ' A source created by an earlier, failed attempt is reused rather than rebuilt.
        If _ViewSource Is Nothing Then _ViewSource = MakeDataGridCollectionViewSource()
        _DataGridCollectionView = MakeDataGridCollectionView(_ViewSource)
        ' Runs only if the template has already supplied the grid; otherwise OnApplyTemplate
        ' rectifies the columns.
        If Not Grid Is Nothing Then RectifyColumns(Grid.Columns)
    End Sub

    Friend MustOverride Sub RectifyColumns(source As ColumnCollection)

    Private _Grid As DataGridControl

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        ' The template must contain a DataGridControl named _DataGrid, because the lines below
        ' dereference it, and DirectCast requires its View to be a ViewBase.
        _Grid = GetTemplateChild("_DataGrid")

        AddHandler Grid.Columns.CollectionChanged, New NotifyCollectionChangedEventHandler(AddressOf _ColumnCollectionChanged)
        AddHandler Grid.SortDirectionChanging, AddressOf _OnSortDirectionChanging
        AddHandler DirectCast(Grid.View, Xceed.Wpf.DataGrid.Views.ViewBase).PropertyChanged, AddressOf GridPropertyChanged

        RectifyColumns(_Grid.Columns)
    End Sub

    '##################################################
    'FixedColumnCount behavior
    '##################################################
    Private Sub _ColumnCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        AssertFixedColumnCount()
    End Sub

    Private Sub GridPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "FixedColumnCount" Then AssertFixedColumnCount()
    End Sub

    Protected Sub AssertFixedColumnCount()
        Try
            With DirectCast(Grid.View, TableView)
                ' Keeps at least one fixed column after any column change or FixedColumnCount
                ' change. If the view is not a TableView, the cast throws and nothing changes.
                If .FixedColumnCount = 0 Then .FixedColumnCount = 1
            End With
        Catch ex As Exception

        End Try
    End Sub

    '##################################################
    'Sort behavior
    '##################################################
    Private Sub _OnSortDirectionChanging(sender As Object, e As ColumnSortDirectionChangingEventArgs)
        Try
            ' Read now, on the UI thread, because the continuation runs later. It is True when
            ' Shift is not held, and it is passed as CommitSorting's clear argument.
            Dim canAppend As Boolean = Not System.Windows.Input.Keyboard.Modifiers.HasFlag(System.Windows.Input.ModifierKeys.Shift)
            ' For an ascending request, the column's values are loaded first. CommitSorting then
            ' runs on the UI thread once the task ends, whether or not it succeeded.
            If e.NextSortDirection = SortDirection.Ascending Then
                Provider.RequestPropertiesAsync(New String() {e.Column.FieldName}, Nothing).ContinueWith(
                    Sub(t As System.Threading.Tasks.Task)
                        DispatcherHelper.CheckBeginInvokeOnUI(
                            Sub() CommitSorting(e.Column.FieldName, ListSortDirection.Ascending, canAppend)
                        )
                    End Sub
                )
                ' Resetting the next direction to the current one stops the grid from sorting now
                ' and leaves the sort to CommitSorting.
                e.NextSortDirection = e.CurrentSortDirection
            ElseIf e.NextSortDirection = SortDirection.Descending Then
                Provider.RequestPropertiesAsync(New String() {e.Column.FieldName}, Nothing).ContinueWith(
                    Sub(t As System.Threading.Tasks.Task)
                        DispatcherHelper.CheckBeginInvokeOnUI(
                            Sub() CommitSorting(e.Column.FieldName, ListSortDirection.Descending, canAppend)
                        )
                    End Sub
                )
                e.NextSortDirection = e.CurrentSortDirection
            End If
        Catch ex As Exception
            log.Warn(ex, "On Requesting Values for Sorting", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Empty by default, so without an override an intercepted sort never takes effect.
    ''' </summary>
    Public Overridable Sub CommitSorting(propertyName As String, direction As ListSortDirection, clear As Boolean)
    End Sub

    Public ReadOnly Property Grid As DataGridControl
        Get
            Return _Grid
        End Get
    End Property

#Region "Commands"
    ''' <summary>
    ''' Flag combination used when loading settings, whereas saving uses UserSettings.All.
    ''' </summary>
    Private Const USER_SETTINGS As Settings.UserSettings = CType(1114385, Settings.UserSettings)

    Private Const TEST_PATH As String = "D:\scratch\testsettings.xml"

    Private _SaveSettingsCommand As ICommand = New RelayCommand(
            Sub() SaveSettings(), False)

    Public ReadOnly Property SaveSettingsCommand As ICommand
        Get
            Return _SaveSettingsCommand
        End Get
    End Property

    Private _LoadSettingsCommand As ICommand = New RelayCommand(
            Sub() LoadSettings(), False)

    Public ReadOnly Property LoadSettingsCommand As ICommand
        Get
            Return _LoadSettingsCommand
        End Get
    End Property

    Private Sub SaveSettings()
        Dim settings As New SettingsRepository()
        ' Copies all of the grid's user settings into the repository, then serializes the
        ' repository to the fixed settings path.
        Me.Grid.SaveUserSettings(settings, Xceed.Wpf.DataGrid.Settings.UserSettings.All)
        XMLHelper.SaveAsXMLFile(settings, TEST_PATH)
    End Sub

    Private Sub LoadSettings()
        ' Reads the repository back from the same path and applies only the USER_SETTINGS flags.
        Dim settings As SettingsRepository = XMLHelper.LoadFromFile(Of Xceed.Wpf.DataGrid.Settings.SettingsRepository)(TEST_PATH)
        Me.Grid.LoadUserSettings(settings, USER_SETTINGS)
    End Sub

    '=================================================================================================================
    Private _ExportToExcelCommand As ICommand = New RelayCommand(AddressOf DoExport, False)

    Public ReadOnly Property ExportToExcelCommand As ICommand
        Get
            Return _ExportToExcelCommand
        End Get
    End Property

    Private Sub DoExport()
        Try
            ' An empty file name skips the export, and any error during the export is swallowed.
            Dim filename As String = FileEncryption.ChooseFileToSave("xls Datei|*.xls", "Im Excel Format exportieren", "")
            If filename <> "" Then
                Dim exporter As ExporterBase = New ExcelExporter(Me.Grid)
                exporter.Export(filename)
                ' Opens the folder that holds the exported file.
                FileHelper.TryOpen(IO.Path.GetDirectoryName(filename))
            End If
        Catch ex As Exception

        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Refreshes synchronously, then broadcasts a filter-changed state message and returns an
    ''' already completed task holding True.
    ''' </summary>
    Public Function RefreshAsync(Optional options As Object = Nothing) As Task(Of Boolean) Implements IRefreshable.RefreshAsync
        DataGridCollectionView.Refresh()
        ViewModelStateChangedMessage.Send(Nothing, ViewModelStateChangedMessage.ChangedStates.IsFilterChanged)
        Return Task.FromResult(True)

    End Function

    Public Sub RaisePropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
End Class
