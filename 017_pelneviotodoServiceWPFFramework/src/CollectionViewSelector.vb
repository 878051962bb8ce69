' Supplies a SelectorBase from one ICollectionView. The target objects are the view's items in its
' current filtered and sorted order. The source objects are its underlying SourceCollection.
' Either sequence throws while being enumerated if an item is not a ViewModelBase.
Imports pelnevio.todoService
Imports pelnevio.todoService.Common.ViewModel

Public Class CollectionViewSelector : Inherits SelectorBase

    Sub New(source As ComponentModel.ICollectionView)
        _Source = source
    End Sub

    Private _Source As ComponentModel.ICollectionView

    Protected Overrides Function _GetTargetObjects() As IEnumerable(Of Common.ViewModel.ViewModelBase)

        Return _Source.Cast(Of ViewModelBase)

    End Function

    Protected Overrides Function _GetSourceObjects() As IEnumerable(Of Common.ViewModel.ViewModelBase)

        Return _Source.SourceCollection.Cast(Of ViewModelBase)

    End Function


End Class
