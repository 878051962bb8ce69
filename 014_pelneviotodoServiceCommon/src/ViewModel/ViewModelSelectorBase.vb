' Tracks which view models are selected by storing their UniqID in a hash set. Two different
' instances with the same UniqID therefore count as one selection. Count is raised as changed only
' when an add or remove actually alters the set.
Imports GalaSoft.MvvmLight

Namespace ViewModel
    Public MustInherit Class ViewModelSelectorBase
        Inherits ObservableObject
        Implements ISelectionManager(Of ViewModelBase)

        Private _IDS As HashSet(Of String) = New HashSet(Of String)

        Public ReadOnly Property Count As Integer Implements ISelectionManager(Of ViewModelBase).Count
            Get
                Return _IDS.Count
            End Get
        End Property

        Function IsSelected(item As ViewModelBase) As Boolean Implements ISelectionManager(Of ViewModelBase).IsSelected
            Return _IDS.Contains(item.UniqID)
        End Function

        Function AddToSelection(item As ViewModelBase) As Boolean Implements ISelectionManager(Of ViewModelBase).AddToSelection
            ' HashSet.Add returns False for an ID that is already present, so re-adding raises no
            ' notification and returns False.
            If _IDS.Add(item.UniqID) Then
                RaisePropertyChanged(Function() Count)
                Return True
            Else
                Return False
            End If
        End Function
        Function RemoveFromSelection(item As ViewModelBase) As Boolean Implements ISelectionManager(Of ViewModelBase).RemoveFromSelection
            If _IDS.Remove(item.UniqID) Then
                RaisePropertyChanged(Function() Count)
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Returns True only when the state actually changed: for example, Toggle(item, True) on an
        ''' already selected item returns False and changes nothing.
        ''' </summary>
        Function Toggle(item As ViewModelBase, newState As Boolean) As Boolean Implements ISelectionManager(Of ViewModelBase).Toggle
            If newState AndAlso Not IsSelected(item) Then
                Return AddToSelection(item)
            ElseIf Not newState And IsSelected(item) Then
                Return RemoveFromSelection(item)
            Else
                Return False
            End If
        End Function
    End Class

End Namespace
