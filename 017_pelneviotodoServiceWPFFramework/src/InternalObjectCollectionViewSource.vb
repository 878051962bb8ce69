' Shows view-model objects in a collection view sorted by display name, grouped by
' ClassDescription, and filtered by the ParentID property. Setting ParentID calls TryRefresh so
' the filter runs again.
Imports pelnevio.Common.WPFControls
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel

Public Class InternalObjectCollectionViewSource
    Inherits SearchableCollectionViewSourceBase(Of ViewInternalObjectBase)

    Public Sub New()
        SortDescriptions.Add(New ComponentModel.SortDescription("DisplayName.Value", ComponentModel.ListSortDirection.Ascending))
        GroupDescriptions.Add(New System.Windows.Data.PropertyGroupDescription("ClassDescription"))
        ' Live filtering and sorting on these paths let items be re-filtered or re-sorted when
        ' these values change, without a manual refresh.
        LiveFilteringProperties.Add("HasChanged")
        LiveFilteringProperties.Add("Target.ParentID")
        LiveSortingProperties.Add("DisplayName.Value")
    End Sub

    Protected Overrides Function _CustomMatch(objectToFilter As ViewInternalObjectBase) As Task(Of Boolean)
        ' An empty ParentID selects objects whose Target.ParentID passes MatchesEmptyGUID, instead
        ' of comparing for an equal string.
        If ParentID = "" Then
            Return Task.FromResult(objectToFilter.Target.ParentID.MatchesEmptyGUID())
        Else
            Return Task.FromResult(objectToFilter.Target.ParentID = ParentID)
        End If
    End Function

    Dim _ParentID As String = ""
    Public Property ParentID As String
        Get
            Return _ParentID
        End Get
        Set(value As String)
            _ParentID = value
            TryRefresh()
        End Set
    End Property
End Class
