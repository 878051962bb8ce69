' Holds WPF view-model helpers. ViewLibrarySetup wraps a LibrarySetup with its source, favorite
' and default flags, and a confirm-then-update delete command. ComparableCollection is an
' observable collection that tests membership through a comparison delegate and orders collections
' by their first element. ObservableHashSet turns away duplicate adds.
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel

Public Class ViewLibrarySetup
    Inherits ConfirmableViewModelBase(Of LibrarySetup)


    Public Enum Sources
        Undefined
        Preset
        CustomUser
        CustomProject
    End Enum

    Sub New(setup As LibrarySetup, source As Sources, desc As ILibraryDescriptor)
        ' The base receives the workspace context from the service locator. The descriptor and
        ' source are kept for delete and display.
        MyBase.New(setup, WPFServiceLocator.ViewWorkspace.WorkspaceContext, Nothing)
        _Desc = desc
        _Source = source
    End Sub

    Dim _IsFavorite As Boolean
    Public Property IsFavorite As Boolean
        Get
            Return _IsFavorite
        End Get
        Set(value As Boolean)
            [Set](Function() IsFavorite, _IsFavorite, value)
        End Set
    End Property

    Dim _IsDefault As Boolean
    Public Property IsDefault As Boolean
        Get
            Return _IsDefault
        End Get
        Set(value As Boolean)
            [Set](Function() IsDefault, _IsDefault, value)
        End Set
    End Property

    Dim _Desc As ILibraryDescriptor
    ''' <summary>
    ''' Exposes the wrapped Target under a typed name.
    ''' </summary>
    Public ReadOnly Property Setup As LibrarySetup
        Get
            Return Target
        End Get
    End Property

    Dim _Source As Sources = Sources.Undefined
    Public ReadOnly Property Source As Sources
        Get
            Return _Source
        End Get
    End Property

    ''' <summary>
    ''' The RelayCommand has no CanExecute, so any enabling rule must come from CanDelete, which is
    ''' true only for CustomUser setups.
    ''' </summary>
    Dim _DeleteCommand As System.Windows.Input.ICommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf DeleteExecute)

    Public ReadOnly Property DeleteCommand As System.Windows.Input.ICommand
        Get
            Return _DeleteCommand
        End Get
    End Property

    Public ReadOnly Property CanDelete As Boolean
        Get
            Return Source = Sources.CustomUser
        End Get
    End Property

    ''' <summary>
    ''' Asks for confirmation with the setup label. Only after a yes does it call UpdateUserSetup
    ''' with the label, the descriptor and Nothing. Declining changes nothing.
    ''' </summary>
    Private Async Sub DeleteExecute()
        Dim result = Await MessageboxInteractor.ConfirmDelete(WPFServiceLocator.MainViewModel, Setup.Label)

        If result Then
            WPFServiceLocator.UserSettings.UpdateUserSetup(Setup.Label, _Desc, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Gives a user-facing German label for each source, and an empty string for Undefined.
    ''' </summary>
    Public ReadOnly Property SourceDescription As String
        Get
            Select Case _Source
                Case Sources.Preset
                    Return "Vordefiniertes Layout"
                Case Sources.CustomUser
                    Return "Eigenes Layout"
                Case Sources.CustomProject
                    Return "Projektweites Layout"
                Case Else
                    Return ""
            End Select
        End Get
    End Property
End Class

Public Class ComparableCollection(Of T, TCompareType)
    Inherits System.Collections.ObjectModel.ObservableCollection(Of T)
    Implements IEquatable(Of TCompareType), IComparable(Of ComparableCollection(Of T, TCompareType)), IComparable

    ''' <summary>
    ''' Decides whether an element of type T matches a value of the compare type.
    ''' </summary>
    Public Delegate Function CompareDelegate(value As T, compareTo As TCompareType) As Boolean

    Sub New(comparer As CompareDelegate, items As IEnumerable(Of T))
        MyBase.New(items)
        _Comparer = comparer
    End Sub


    Sub New(comparer As CompareDelegate)
        _Comparer = comparer
    End Sub

    Sub New()
        ' With no delegate given, an element matches when its Equals returns true for the compare
        ' value.
        _Comparer = Function(a, b) a.Equals(b)
    End Sub

    Dim _Comparer As CompareDelegate

    ''' <summary>
    ''' Following LINQ on an empty argument list, HasAny returns False, while HasAll and HasNone
    ''' return True.
    ''' </summary>
    Public Function HasAny(ParamArray items() As TCompareType) As Boolean
        Return items.Any(Function(i) Has(i))
    End Function

    Public Function HasAll(ParamArray items() As TCompareType) As Boolean
        Return items.All(Function(i) Has(i))
    End Function

    Public Function HasNone(ParamArray items() As TCompareType) As Boolean
        Return items.All(Function(i) HasNot(i))
    End Function

    ''' <summary>
    ''' Scans the items in order and stops at the first match.
    ''' </summary>
    Public Function Has(item As TCompareType) As Boolean
        For Each i In Me.Items
            If _Comparer(i, item) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function HasNot(item As TCompareType) As Boolean
        For Each i In Me.Items
            If _Comparer(i, item) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' The collection counts as equal to a single value when any element matches it.
    ''' </summary>
    Public Overloads Function Equals(other As TCompareType) As Boolean Implements IEquatable(Of TCompareType).Equals
        Return Has(other)
    End Function

    ''' <summary>
    ''' Nothing sorts below this collection, so the result is 1. Two empty collections compare as 0.
    ''' If only the other is empty the result is 1, and if only this one is empty it is -1.
    ''' Otherwise only the first elements are compared: {2, 9} against {3} compares 2 with 3.
    ''' </summary>
    Public Function CompareToOther(other As ComparableCollection(Of T, TCompareType)) As Integer
        If other Is Nothing Then
            Return 1
        End If

        If other.Count = 0 Then
            If Me.Count = 0 Then
                Return 0
            Else
                Return 1
            End If
        End If

        If Me.Count = 0 Then
            Return -1
        End If

        Return pelnevio.Common.Utilities.Helpers.DefaultCompare(Me.First(), other.First())
    End Function

    Private Function IComparable_CompareTo(other As ComparableCollection(Of T, TCompareType)) As Integer Implements IComparable(Of ComparableCollection(Of T, TCompareType)).CompareTo
        Return CompareToOther(other)
    End Function

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' An argument of another type becomes Nothing through TryCast, so the result is 1.
        Return CompareToOther(TryCast(obj, ComparableCollection(Of T, TCompareType)))
    End Function
End Class

Public Class ObservableHashSet(Of T)
    Inherits System.Collections.ObjectModel.ObservableCollectionEx(Of T)

    ''' <summary>
    ''' The duplicate check uses Contains and returns False without adding. Because it is Shadows,
    ''' it applies only when Add is called through an ObservableHashSet reference.
    ''' </summary>
    Public Shadows Function Add(item As T) As Boolean
        If Contains(item) Then
            Return False
        End If

        MyBase.Add(item)
        Return True
    End Function

End Class
