' Wraps data for the Xceed DataGrid in collection views. The view source filters live on each
' item's HasChanged property. The factory builds one DataGridCollectionView over any enumerable
' and registers item properties by name and value path, each typed as Object. Callers read the
' result through View.
Imports Xceed.Wpf.DataGrid

Public Class ServiceGridCollectionViewSource
    Inherits DataGridVirtualizingCollectionViewSource

    Public Sub New()
        MyBase.New()
        ' Re-runs the view's filter for an item whenever its HasChanged value changes, not only
        ' when the view is refreshed.
        Me.LiveFilteringProperties.Add("HasChanged")
    End Sub
End Class

Public Class ScriptGridCollectionViewFactory

    Private _View As DataGridCollectionView

    Public Sub New(source As System.Collections.IEnumerable)
        _View = New DataGridCollectionView(source)
    End Sub

    Public Sub Add(propertyName As String, propertyPath As String)
        View.ItemProperties.Add(
            New DataGridItemProperty(propertyName,
                                     propertyPath,
                                     GetType(Object),
                                     True))

    End Sub

    ''' <summary>
    ''' Uses the name as its own value path, so Add("Name") registers the same property as
    ''' Add("Name", "Name").
    ''' </summary>
    Public Sub Add(propertyName As String)
        View.ItemProperties.Add(
            New DataGridItemProperty(propertyName,
                                     propertyName,
                                     GetType(Object),
                                     True))

    End Sub

    Public ReadOnly Property View As DataGridCollectionView
        Get
            Return _View
        End Get
    End Property

End Class
