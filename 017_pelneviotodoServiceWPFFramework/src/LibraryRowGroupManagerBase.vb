''' <summary>
''' The constructor of LibraryRowGroupManagerBase, which LibraryRowAutoGroupManager.vb calls
''' with a group description's Reduce.
''' </summary>
Partial Public Class LibraryRowGroupManagerBase(Of TGroupData)

    ''' <summary>
    ''' reduce maps the row's value at the group's path to the group key (as
    ''' LibraryRowAutoGroupManager takes that value as it is).
    ''' </summary>
    Public Sub New(reduce As Func(Of Object, TGroupData), format As Func(Of TGroupData, String), compare As Func(Of TGroupData, TGroupData, Integer))
        MyBase.New(Function(row, path) reduce(row.GetValue(path)), format, compare)
    End Sub

End Class
