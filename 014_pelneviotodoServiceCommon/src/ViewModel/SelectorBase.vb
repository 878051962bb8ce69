' Abstract base for a selection bar over a set of view models. Subclasses supply two sequences:
' the bulk select commands and ViewCount work on the target objects, and the other counts work on
' the source objects. Every count is recomputed on each read. The constructor subscribes to
' ViewModelStateChangedMessage, so a change of IsSelected or IsDirty on any view model makes this
' object re-raise the matching count properties for its bindings.
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports GalaSoft.MvvmLight.Messaging

Namespace ViewModel
Public MustInherit Class SelectorBase : Inherits ObservableObject
    Private Enum SelectionOptions
        SelectOn
        SelectOff
        SelectToggle

    End Enum

    ''' <summary>
    ''' Both hooks are enumerated again on every property read and command run, so they should be
    ''' cheap to call repeatedly.
    ''' </summary>
    Protected MustOverride Function _GetTargetObjects() As IEnumerable(Of ViewModelBase)
    Protected MustOverride Function _GetSourceObjects() As IEnumerable(Of ViewModelBase)

    Private _Objects As IEnumerable(Of ViewModelBase)


    Public Sub New()
        ' Registered on Messenger.Default with no token, so this object receives every
        ' ViewModelStateChangedMessage sent there, whichever view model sent it.
        Messenger.Default.Register(Of ViewModelStateChangedMessage)(Me, AddressOf UpdateValues)
    End Sub

    ''' <summary>
    ''' Raising only tells bindings to read again; the getters then recount. A filter change
    ''' refreshes ViewCount alone, because the other counts use the source objects.
    ''' </summary>
    Private Sub UpdateValues(obj As ViewModelStateChangedMessage)
        If obj.IsSelectedChanged Then
            RaisePropertyChanged(Of Integer)(Function() SelectedCount)
            RaisePropertyChanged(Of Boolean)(Function() IsAnySelected)
        End If
        If obj.IsDirtyChanged Then
            RaisePropertyChanged(Of Integer)(Function() DirtyCount)
            RaisePropertyChanged(Of Boolean)(Function() IsAnyDirty)
        End If
        If obj.IsFilterChanged Then
            RaisePropertyChanged(Of Integer)(Function() ViewCount)

        End If

    End Sub

    Public ReadOnly Property IsAnySelected As Boolean
        Get
            Return _GetSourceObjects.Any(Function(e) e.IsSelected = True)
        End Get
    End Property

    Public ReadOnly Property SelectedCount As Integer
        Get
            Return _GetSourceObjects.Count(Function(e) e.IsSelected = True)
        End Get
    End Property
    Public ReadOnly Property TotalCount As Integer
        Get
            Return _GetSourceObjects.Count
        End Get
    End Property
    Public ReadOnly Property ViewCount As Integer
        Get
            Return _GetTargetObjects.Count
        End Get
    End Property

    Public ReadOnly Property DirtyCount As Integer
        Get
            Return _GetSourceObjects.Count(Function(e) e.IsDirty = True)
        End Get
    End Property
    Public ReadOnly Property IsAnyDirty As Boolean
        Get
            Return _GetSourceObjects.Any(Function(e) e.IsDirty = True)
        End Get
    End Property

    Private _SelectAllCommand As New RelayCommand(Sub() ForAll(SelectionOptions.SelectOn), False)

    Public ReadOnly Property SelectAllCommand As RelayCommand
        Get
            Return _SelectAllCommand
        End Get
    End Property

    Private _SelectNoneCommand As New RelayCommand(Sub() ForAll(SelectionOptions.SelectOff), False)
    Public ReadOnly Property SelectNoneCommand As RelayCommand
        Get
            Return _SelectNoneCommand
        End Get
    End Property

    Private _ToggleAllCommand As New RelayCommand(Sub() ForAll(SelectionOptions.SelectToggle), False)
    Public ReadOnly Property ToggleAllCommand As RelayCommand
        Get
            Return _ToggleAllCommand
        End Get
    End Property

    ''' <summary>
    ''' Toggling flips each target on its own: selections True, False, False become False, True,
    ''' True. Each actual change in IsSelected sends a ViewModelStateChangedMessage.
    ''' </summary>
    Private Sub ForAll(selectionOption As SelectionOptions)
        For Each changingObject In _GetTargetObjects()
            If selectionOption = SelectionOptions.SelectOn Then
                changingObject.IsSelected = True
            ElseIf selectionOption = SelectionOptions.SelectOff Then
                changingObject.IsSelected = False
            Else
                changingObject.IsSelected = Not changingObject.IsSelected
            End If
        Next

    End Sub

End Class
End Namespace
