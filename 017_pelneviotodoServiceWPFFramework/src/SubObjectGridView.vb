' Shows the objects of a ViewSubObjectLibrary, taken from the DataContext, in an Xceed data grid,
' and maps a LibrarySetup onto the grid and back again. Building the view registers the control as
' the library's filter and setup handler. It feeds the library's objects, item properties and stat
' functions into a DataGridCollectionViewSource, and filters rows by both the search pattern and
' the library filter. A DataContext change applies the library's setup, RectifyColumns rebuilds
' the columns from the stored setup, and ExtractCurrentSetup reads groups, sorts and visible
' columns back into a new LibrarySetup.
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Behaviors
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.Common.ViewModel.Providers
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.todoService.FieldDefinitions
Imports Xceed.Wpf.DataGrid
Imports Xceed.Wpf.DataGrid.Stats

Imports System.ComponentModel
Imports System.Windows

Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Controls

Partial Public Class SubObjectGridView
    Inherits ObjectGridViewBase
    Implements ILibrarySetupHandler

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger())

    Public Shared ReadOnly ShowAutoFilterRowProperty As DependencyProperty = DependencyProperty.Register("ShowAutoFilterRow", GetType(Boolean), GetType(SubObjectGridView), New PropertyMetadata(False))
    Public Property ShowAutoFilterRow() As Boolean
        Get
            Return GetValue(ShowAutoFilterRowProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowAutoFilterRowProperty, value)
        End Set
    End Property

    Sub New()
        MyBase.New()
    End Sub

    Shared Sub New()
        ' Makes WPF look up the default style keyed by SubObjectGridView instead of the base
        ' class's, so this control needs its own theme style.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(SubObjectGridView), New FrameworkPropertyMetadata(GetType(SubObjectGridView)))
    End Sub

    ''' <summary>
    ''' Runs SelectGroupExecute with the Group passed as the command parameter.
    ''' </summary>
    Private _SelectGroupCommand As RelayCommand(Of Group) = New RelayCommand(Of Group)(AddressOf SelectGroupExecute, False) 'command instance
    Public ReadOnly Property SelectGroupCommand As RelayCommand(Of Group)
        Get
            Return _SelectGroupCommand
        End Get
    End Property

    'the custom command defintion
    Private Sub SelectGroupExecute(obj As Group)
        ' Applies one selection rule to every item of the group and skips items that are not
        ' ViewModelBase. Shift is checked before Ctrl, so holding both clears the selection, and
        ' only the left-hand keys count.
        For Each item As Object In obj.GetItems()
            Dim vm = TryCast(item, ViewModelBase)
            If vm IsNot Nothing Then
                If Keyboard.IsKeyDown(Input.Key.LeftShift) Then
                    vm.IsSelected = False
                ElseIf Keyboard.IsKeyDown(Input.Key.LeftCtrl) Then
                    ' Ctrl toggles each item on its own, so a group with one selected and one
                    ' unselected item ends with those two swapped.
                    vm.IsSelected = Not vm.IsSelected
                Else : vm.IsSelected = True
                End If
            End If
        Next
    End Sub


    Protected Overrides Function MakeDataGridCollectionViewSource() As CollectionViewSource
        ' Without a ViewSubObjectLibrary in DataContext no source is built.
        If PropertyProvider Is Nothing Then Return Nothing

        ' Registers this control with the library as its filter and setup handler before the view
        ' exists.
        PropertyProvider.FilterHandler = Me
        PropertyProvider.SetupHandler = Me

        Dim source As New DataGridCollectionViewSource()
        With source
            ' Item properties are not inferred from the objects; MakeDataGridCollectionView adds
            ' the library's own property definitions instead.
            .AutoCreateItemProperties = False
            .Source = PropertyProvider.Objects
        End With
        Return source
    End Function

    Protected Overrides Function MakeDataGridCollectionView(source As CollectionViewSource) As ICollectionView
        ' The source must be the DataGridCollectionViewSource made by
        ' MakeDataGridCollectionViewSource, since any other type makes the cast throw;
        ' PropertyProvider is used here without a null check.
        Dim datagridsource = DirectCast(source, DataGridCollectionViewSource)

        For Each prop In PropertyProvider.GetDataGridProperties
            datagridsource.ItemProperties.Add(prop)
        Next

        For Each statFunc In PropertyProvider.StatFunctions
            datagridsource.StatFunctions.Add(statFunc)
        Next

        ' View is read only after the item properties and stat functions are added, and the filter
        ' is attached before the library receives the view through SetDefaultView.
        Dim view = source.View

        view.Filter = New Predicate(Of Object)(AddressOf PropertyFilter)
        PropertyProvider.SetDefaultView(view)
        Return view
    End Function

    Private Function PropertyFilter(o As Object) As Boolean
        ' With no library there is no filtering, so every row is shown.
        If PropertyProvider Is Nothing Then Return True
        ' A row must pass both the search predicate built from CurrentSearchPattern and the
        ' library filter; AndAlso skips the library filter once the search rejects the row.
        Return PropertyProvider.SearchFilter(CurrentSearchPattern)(o) AndAlso PropertyProvider.Filter(o)
    End Function

#Region "DependencyProperty and Accessors"
    Public ReadOnly Property PropertyProvider As ViewSubObjectLibrary
        Get
            ' TryCast yields Nothing for any other DataContext type, and the callers that check
            ' for it treat that as having no library.
            Return TryCast(DataContext, ViewSubObjectLibrary)
        End Get
    End Property

    Public Shared ReadOnly DisplayPropertiesProperty As DependencyProperty = DependencyProperty.Register("DisplayProperties", GetType(IEnumerable(Of String)), GetType(SubObjectGridView), New PropertyMetadata(Nothing))
    Public Property DisplayProperties() As IEnumerable(Of String)
        Get
            Return GetValue(DisplayPropertiesProperty)
        End Get
        Set(value As IEnumerable(Of String))
            SetValue(DisplayPropertiesProperty, value)
        End Set
    End Property

#End Region

#Region "Group Define"


    'Client-Side Sorting
    Public Overrides Sub CommitSorting(propertyName As String, direction As ListSortDirection, clear As Boolean)
        ' With clear set, this sort replaces all others. Otherwise an existing sort on the same
        ' property is removed and the new one is appended as the lowest-priority key: with sorts
        ' Name asc and Date desc, committing Name desc gives Date desc, then Name desc.
        If clear Then
            DataGridCollectionView.SortDescriptions.Clear()
        Else
            DataGridCollectionView.SortDescriptions.RemoveAll(Function(s) s.PropertyName = propertyName)
        End If
        DataGridCollectionView.SortDescriptions.Add(New SortDescription() With {.PropertyName = propertyName, .Direction = direction})
        Return
    End Sub

#End Region

#Region "Column Configuration"

    Private Function GetLabelFromDescription(source As Behaviors.GroupDescriptionBase) As String
        ' The label falls back to the label of the first grid property whose path matches
        ' DataPath, then to "No Label" plus a fresh GUID, so the result is never empty. VB
        ' compares Nothing as equal to "", so a null label falls through too.
        Dim desc = source.Label
        If desc = "" Then
            Dim prop = PropertyProvider.GetDataGridProperties.FirstOrDefault(Function(p) p.MatchesPath(source.DataPath))
            If prop IsNot Nothing Then
                desc = prop.Label
            End If
        End If
        If desc = "" Then
            desc = $"No Label {Guid.NewGuid().ToString()}"
        End If
        Return desc
    End Function

    Private Function TryAddColumn(columns As ColumnCollection, newColumn As Column) As Boolean
        ' Any failure from adding or from AssertFixedColumnCount is swallowed and reported as
        ' False, and a column added before the assertion throws stays in the collection. The
        ' callers here ignore the result.
        Try
            'try to addd the column
            columns.Add(newColumn)
            AssertFixedColumnCount()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Friend Overrides Sub RectifyColumns(columns As ColumnCollection)
        ' Columns are rebuilt from scratch on every call.
        columns.Clear()

        ' A stored setup is used only when it lists at least one field; otherwise every grid
        ' property is shown.
        If _AppliedSetup IsNot Nothing AndAlso _AppliedSetup.Columns.Fields.Count > 0 Then

            If _AppliedSetup.ShowActionColumn Then
                ' The action column is taken from the first grid property and added before the
                ' setup's fields.
                TryAddColumn(columns, PropertyProvider.GetDataGridProperties.First().GetColumn)
            End If


            ' Setup fields come first, in setup order, each carrying its width, grouping flag and
            ' field description as Tag; fields with no matching property are dropped.
            For Each c In _AppliedSetup.Columns.Fields
                Dim prop = PropertyProvider.GetDataGridProperties.FirstOrDefault(Function(p) p.MatchesField(c))
                If prop IsNot Nothing Then
                    Dim col = prop.GetColumn()
                    col.Tag = c
                    col.Width = c.Width
                    col.AllowGroup = c.AllowGroup
                    TryAddColumn(columns, col)
                End If
            Next

            ' Every property whose Name is not yet a column FieldName is added as a hidden column,
            ' so each property still gets a column.
            For Each prop In PropertyProvider.GetDataGridProperties
                If Not columns.Select(Function(c) c.FieldName).Contains(prop.Name) Then
                    Dim col = prop.GetColumn()
                    col.Visible = False

                    If prop.PathInfo IsNot Nothing AndAlso prop.PathInfo.FieldDescription IsNot Nothing Then
                        col.Tag = prop.PathInfo.FieldDescription
                        col.AllowGroup = prop.PathInfo.FieldDescription.AllowGroup
                    End If
                    TryAddColumn(columns, col)
                End If
            Next
        Else
            ' Without a usable setup, every property gets a visible column in library order,
            ' tagged with its field description when one exists.
            For Each prop In PropertyProvider.GetDataGridProperties
                Dim col = prop.GetColumn
                If prop.PathInfo IsNot Nothing AndAlso prop.PathInfo.FieldDescription IsNot Nothing Then
                    col.Tag = prop.PathInfo.FieldDescription
                    col.AllowGroup = prop.PathInfo.FieldDescription.AllowGroup
                End If
                TryAddColumn(columns, col)
            Next
        End If
        ' Runs again after the whole rebuild, outside TryAddColumn, so a failure here reaches the
        ' caller.
        AssertFixedColumnCount()
    End Sub

#End Region

    Private Sub _AddGroup(Of T)(fromDescriptor As Behaviors.GroupDescriptionBase(Of T), comp As Func(Of T, T, Integer))
        ' Writes the resolved label back onto the descriptor before the group description is
        ' looked up by path and label.
        fromDescriptor.Label = GetLabelFromDescription(fromDescriptor)

        DataGridCollectionView.GroupDescriptions.Add(LibraryRowAutoGroupManager.Instance.GetGroupDescription(fromDescriptor.DataPath, fromDescriptor.Label))

    End Sub

    ''' <summary>
    ''' Any error while applying the library's setup is logged and not rethrown, including the
    ''' NullReferenceException raised when DataContext is not a ViewSubObjectLibrary.
    ''' </summary>
    Private Sub SubObjectGridView_DataContextChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Try
            ApplySetup(PropertyProvider.AppliedSetup)
        Catch ex As Exception
            log.Error(ex, "While Applying Setup")
        End Try
    End Sub


    ''' <summary>
    ''' RectifyColumns builds its columns from this setup, and ExtractCurrentSetup copies its filter
    ''' expression, description and action-column flag.
    ''' </summary>
    Private _AppliedSetup As LibrarySetup

    Public Function ExtractCurrentSetup() As LibrarySetup Implements ILibrarySetupHandler.ExtractCurrentSetup

        Dim output As New LibrarySetup

        For Each g In DataGridCollectionView.GroupDescriptions

            ' Every group description must be a DataGridGroupDescription, because this conversion
            ' is outside any Try and another type makes the extraction throw. Each one becomes a
            ' ValueGroup keyed only by property name.
            Dim dg As DataGridGroupDescription = g
            output.Groups.Items.Add(New ValueGroup() With {.DataPath = dg.PropertyName})

        Next

        ' Sorts keep the priority order they have in the view.
        For Each s In DataGridCollectionView.SortDescriptions

            output.Sorts.Items.Add(New SortDescriptionBase() With {.DataPath = s.PropertyName, .Direction = s.Direction})

        Next

        ' Visible columns are written in on-screen order, and the objectActions column is left
        ' out.
        For Each dgColumn In Grid.Columns.OrderBy(Function(c) c.VisiblePosition)

            If dgColumn.Visible Then
                If Not dgColumn.FieldName = "objectActions" Then
                    Try


                        ' The Tag's field object has its Width overwritten with the column's
                        ' current actual width. A Tag that is Nothing or not a
                        ' FieldDescriptionBase fails here, and that column is logged and left out.
                        Dim field As FieldDescriptionBase = dgColumn.Tag
                        field.Width = dgColumn.ActualWidth
                        output.Columns.Fields.Add(field)

                    Catch ex As Exception
                        log.Warn(ex, "Column could not be extracted")
                    End Try

                End If
            End If
        Next


        ' Settings with no grid counterpart are carried over from the last applied setup; without
        ' one they stay at LibrarySetup's defaults.
        If Not _AppliedSetup Is Nothing Then

            output.FilterExpression = _AppliedSetup.FilterExpression
            output.Description = _AppliedSetup.Description
            output.ShowActionColumn = _AppliedSetup.ShowActionColumn

        End If

        ' Each extraction gets a fresh GUID key, so two calls never return the same key.
        output.Key = Guid.NewGuid.ToString

        Return output

    End Function

End Class
