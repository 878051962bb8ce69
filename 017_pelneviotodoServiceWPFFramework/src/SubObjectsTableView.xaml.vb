' Builds and keeps the columns of the PropertyGrid data grid for a ViewServiceSubObjects data
' context. SetColumns rebuilds them whenever DataContext or FieldPaths changes, and only once both
' are set. The column order is always the main-reference column, then the action column, then one
' DataGridServicePropertyColumn per field path. IsReadOnly swaps the two fixed columns: read-only
' hides the actions and shows the main-reference column if the definition has a main reference
' item path, and editable does the reverse. Errors in these callbacks are logged as warnings
' instead of being thrown.
Imports System.Windows
Imports System.Windows.Controls
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.WPFFramework.ViewModel

Public Class SubObjectsTableView

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty =
        DependencyProperty.Register("IsReadOnly", GetType(Boolean), GetType(SubObjectsTableView), New PropertyMetadata(False, AddressOf OnReadOnlyChanged))

    Public Property IsReadOnly As Boolean
        Set(value As Boolean)
            SetValue(IsReadOnlyProperty, value)
        End Set
        Get
            Return CBool(GetValue(IsReadOnlyProperty))
        End Get
    End Property

    ''' <summary>
    ''' Reading ActionColumn and ViewMainRefColumn creates them if needed. With no
    ''' ViewServiceSubObjects context, MainRefColumnVisibility throws, and the Catch only logs it.
    ''' </summary>
    Private Shared Sub OnReadOnlyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim Me_ As SubObjectsTableView = DirectCast(d, SubObjectsTableView)

            If CBool(e.NewValue) Then
                Me_.ActionColumn.Visibility = Visibility.Collapsed
                Me_.ViewMainRefColumn.Visibility = Me_.MainRefColumnVisibility
            Else
                Me_.ActionColumn.Visibility = Visibility.Visible
                Me_.ViewMainRefColumn.Visibility = Visibility.Collapsed
            End If
        Catch ex As Exception
            log.Warn(ex, "On Hiding Action Column")
        End Try

    End Sub

    Public Shared ReadOnly ShowInfoRowProperty As DependencyProperty =
        DependencyProperty.Register("ShowInfoRow", GetType(Boolean), GetType(SubObjectsTableView), New PropertyMetadata(True))

    Public Property ShowInfoRow As Boolean
        Set(value As Boolean)
            SetValue(ShowInfoRowProperty, value)
        End Set
        Get
            Return CBool(GetValue(ShowInfoRowProperty))
        End Get
    End Property

    ''' <summary>
    ''' The default value is Nothing, which counts as "" in SetColumns, so the grid gets no columns
    ''' until paths are given. "*" means all fields of the definition.
    ''' </summary>
    Public Shared ReadOnly FieldPathsProperty As DependencyProperty =
        DependencyProperty.Register("FieldPaths", GetType(String), GetType(SubObjectsTableView), New PropertyMetadata(AddressOf OnFieldPathsChanged))

    Public Property FieldPaths As String
        Set(value As String)
            SetValue(FieldPathsProperty, value)
        End Set
        Get
            Return CStr(GetValue(FieldPathsProperty))
        End Get
    End Property

    ''' <summary>
    ''' SubObjects must be non-null here. A Nothing path also compares equal to "" and so collapses
    ''' the column.
    ''' </summary>
    Private Function MainRefColumnVisibility() As Visibility
        If SubObjects.Definition.MainReferenceItemPath = "" Then
            Return Visibility.Collapsed
        Else
            Return Visibility.Visible
        End If

    End Function

    Private _ViewMainRefColumn As DataTemplatedColumn
    ''' <summary>
    ''' The column is created once and reused by every SetColumns call. When it is first created it
    ''' is hidden in editable mode and otherwise takes its visibility from the definition, and after
    ''' that it changes only in OnReadOnlyChanged.
    ''' </summary>
    Private ReadOnly Property ViewMainRefColumn As DataTemplatedColumn
        Get
            If _ViewMainRefColumn Is Nothing Then
                _ViewMainRefColumn = New DataTemplatedColumn() _
                        With {.TemplateName = "SubObjectMainRefActionTemplate", .CanUserReorder = False, .CanUserResize = False, .CanUserSort = False}
                If IsReadOnly Then
                    _ViewMainRefColumn.Visibility = MainRefColumnVisibility()
                Else
                    _ViewMainRefColumn.Visibility = Visibility.Collapsed
                End If
                _ViewMainRefColumn.CanUserResize = False
                _ViewMainRefColumn.CanUserReorder = False
                _ViewMainRefColumn.CanUserSort = False

            End If
            Return _ViewMainRefColumn
        End Get
    End Property


    Private _ActionColumn As DataTemplatedColumn
    ''' <summary>
    ''' Created lazily and then reused on every rebuild. It starts collapsed if the view is already
    ''' read-only at first access; after that only OnReadOnlyChanged changes it.
    ''' </summary>
    Private ReadOnly Property ActionColumn As DataTemplatedColumn
        Get
            If _ActionColumn Is Nothing Then
                _ActionColumn = New DataTemplatedColumn() _
                        With {
                        .TemplateName = "SubObjectActionTemplate",
                        .CanUserReorder = False,
                        .CanUserResize = False,
                        .CanUserSort = False}
                _ActionColumn.CanUserResize = False
                _ActionColumn.CanUserReorder = False
                _ActionColumn.CanUserSort = False

                If IsReadOnly Then _ActionColumn.Visibility = Visibility.Collapsed
            End If
            Return _ActionColumn

        End Get
    End Property

    ''' <summary>
    ''' Runs from both the FieldPaths and the DataContext callbacks, so whichever of the two is set
    ''' last builds the columns.
    ''' </summary>
    Private Sub SetColumns()
        If DataContext IsNot Nothing AndAlso
        FieldPaths <> "" Then
            ' TryFindResource returns Nothing for a missing key, so the property columns then have
            ' no cell template instead of failing.
            Dim CellTemplate As DataTemplate = TryCast(Application.Current.TryFindResource("_DefaultDataGridServiceViewTemplate"), DataTemplate)

            With PropertyGrid.Columns
                ' The two fixed columns are cleared and added back as the same instances, so their
                ' visibility carries over across rebuilds.
                .Clear()
                .Add(ViewMainRefColumn)
                .Add(ActionColumn)
                For Each Field In Paths()
                    ' If the header lookup throws partway through the loop, the columns added so
                    ' far stay in the grid and the caller logs the error.
                    .Add(New DataGridServicePropertyColumn() _
                                        With {
                                        .CellTemplate = CellTemplate,
                                        .PropertyPath = Field,
                                        .Header = CType(SubObjects.Definition, Definition.DefinitionWithItems).FindDefinitionByID(Field).Label
                                            })
                Next
            End With
            ' Freezes only the first column, the main-reference one, so it stays in place when
            ' scrolling sideways.
            PropertyGrid.FrozenColumnCount = 1
        End If
    End Sub

    ''' <summary>
    ''' With "*", the definition's items are filtered to DefinitionFieldBase and kept in definition
    ''' order. For example, items field A, a non-field item G and field B give columns A and B. Any
    ''' other value is split on commas by SplitAndTrim.
    ''' </summary>
    Private Function Paths() As IEnumerable(Of String)

        If FieldPaths = "*" Then
            Return DirectCast(SubObjects.Definition, Definition.DefinitionWithItems) _
                .Items.Where(Function(Field) TypeOf (Field) Is Definition.DefinitionFieldBase) _
                .Select(Function(Field) Field.ID)
        Else
            Return FieldPaths.SplitAndTrim(",", False)
        End If

    End Function

    Private ReadOnly Property SubObjects As ViewServiceSubObjects
        Get
            ' TryCast yields Nothing for any other DataContext type, and callers then fail with a
            ' logged warning.
            Return TryCast(DataContext, ViewServiceSubObjects)
        End Get
    End Property

    ''' <summary>
    ''' The static callback forwards to the instance and logs instead of throwing, so a bad path
    ''' does not surface through the property system.
    ''' </summary>
    Private Shared Sub OnFieldPathsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            DirectCast(d, SubObjectsTableView).SetColumns()
        Catch ex As Exception
            log.Warn(ex, "While Setting up Columns")
        End Try

    End Sub

    Private Sub SubObjectsTableView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Try
            SetColumns()
        Catch ex As Exception
            log.Warn(ex, "While Setting up Columns")
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when the routed source is a DataGridCell. It starts editing, so a
    ''' DataGridServicePropertyColumn cell switches to its ServicePropertyEditor. It then gives
    ''' focus to the Control that Functions.FindVisualChild finds in that cell, if any, so typing
    ''' goes straight to the editor.
    ''' </summary>
    Private Sub OnCellSelected(sender As Object, e As RoutedEventArgs)
        Try
            If TypeOf e.OriginalSource Is DataGridCell Then
                DirectCast(sender, DataGrid).BeginEdit(e)

                Dim child As Control = Functions.FindVisualChild(Of Control)(DirectCast(e.OriginalSource, DataGridCell))

                If child IsNot Nothing Then
                    child.Focus()
                End If
            End If
        Catch ex As Exception
            log.Warn(ex, "Something went wrong")
        End Try

    End Sub

End Class
