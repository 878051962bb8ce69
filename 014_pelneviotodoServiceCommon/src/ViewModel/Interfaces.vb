' Declares the capabilities a view model can offer: exposing its model untyped or typed, saving
' with a result code, refreshing, awaiting initialization, selection tracking and undoing changes.
' A container interface hosts a single view model. It can be asked asynchronously whether it may
' close, is notified once closed, and can swap in a replacement view model.
Imports System.ComponentModel
Imports pelnevio.todoService.Common.Enumerations
Namespace ViewModel


Public Interface IModelWrapper
  ReadOnly Property Model As Object
End Interface

Public Interface ISaveable
  Function SaveTargetAsync() As Task(Of ViewModelCRUDResults)
End Interface

Public Interface IRefreshable
  Function RefreshAsync(Optional options As Object = Nothing) As Task(Of Boolean)
End Interface

Public Interface INeedsInitialization
  Function WaitForInitAsync() As Task
  ReadOnly Property TaskName As String
End Interface

''' <summary>
''' Unlike IModelWrapper, this exposes the model typed and constrained to IUniqueModel.
''' </summary>
Public Interface IViewModel(Of TModel As pelnevio.Common.Utilities.Interfaces.IUniqueModel)
  ReadOnly Property Model As TModel
End Interface

Public Interface ISelectableItem
  Property IsSelected As Boolean
End Interface

Public Interface ISelectionManager(Of T)
  Function IsSelected(item As T) As Boolean
  Function AddToSelection(item As T) As Boolean
  Function RemoveFromSelection(item As T) As Boolean
  Function Toggle(item As T, newState As Boolean) As Boolean

  ReadOnly Property Count As Integer

End Interface

Public Interface IUndoable
  Function UndoChanges() As Boolean
End Interface

Public Interface IViewModelContainer
  ''' <summary>
  ''' These synchronous and asynchronous factory shapes produce the ViewModelBase that a container
  ''' hosts.
  ''' </summary>
  Delegate Function ViewModelFactoryAsyncDelegate() As Task(Of ViewModelBase)
  Delegate Function ViewModelFactoryDelegate() As ViewModelBase

  Function OnClosingAsync(interactive As Boolean) As Task(Of Boolean)
  ReadOnly Property IsBusy As Boolean
  Property ViewModel As ViewModelBase
  ReadOnly Property IsOpened As Boolean
  ReadOnly Property ID As String
  Sub OnClosed(id As String)

  Sub Rebase(newViewModel As ViewModelBase)
End Interface
End Namespace
