Imports pelnevio.todoService.Behaviors

''' <summary>
''' ILibrarySetupHandler.ApplySetup of SubObjectGridView.
''' </summary>
Partial Public Class SubObjectGridView

    ''' <summary>
    ''' Remembers the setup (RectifyColumns and ExtractCurrentSetup read it) and, once the grid
    ''' and its view exist, lays out the columns, groups and sorts it names. Nothing resets them to
    ''' the provider's default layout.
    ''' </summary>
    Public Sub ApplySetup(setup As LibrarySetup) Implements ILibrarySetupHandler.ApplySetup
        _AppliedSetup = setup
        If PropertyProvider Is Nothing Then Return
        Dim view = DataGridCollectionView
        If Grid IsNot Nothing Then RectifyColumns(Grid.Columns)
        If view Is Nothing Then Return

        view.GroupDescriptions.Clear()
        view.SortDescriptions.Clear()
        If setup Is Nothing Then Return

        For Each g In setup.Groups.Items
            ' As _AddGroup: the group is made from the description's path and label.
            g.Label = GetLabelFromDescription(g)
            view.GroupDescriptions.Add(LibraryRowAutoGroupManager.Instance.GetGroupDescription(g.DataPath, g.Label))
        Next
        For Each s In setup.Sorts.Items
            CommitSorting(s.DataPath, s.Direction, False)
        Next
    End Sub

End Class
