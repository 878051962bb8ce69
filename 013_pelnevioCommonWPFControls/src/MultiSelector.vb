' Provides an items control that shows each source item with a selection flag backed by an
' external IList. When ItemsSource changes, every item is wrapped in an ItemWrapper that holds a
' back reference to the control, and a WrappedList change is raised so templates rebind. A
' wrapper's IsSelected reads and writes membership in SelectedItems directly, so the bound list is
' the only store of selection state.
Imports System.Collections
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports pelnevio.Common.Logging
Imports GalaSoft.MvvmLight
Imports System.Linq.Expressions

Public Class MultiSelector
    Inherits ItemsControl
    Implements INotifyPropertyChanged

    Public Shared ReadOnly CheckBoxStyleProperty As DependencyProperty = DependencyProperty.Register("CheckBoxStyle", GetType(Style), GetType(MultiSelector), New PropertyMetadata(Nothing))
    ''' <summary>
    ''' Defaults to Nothing. While it is Nothing, every wrapper reads as unselected and setting
    ''' IsSelected has no effect.
    ''' </summary>
    Public Shared ReadOnly SelectedItemsProperty As DependencyProperty = DependencyProperty.Register("SelectedItems", GetType(IList), GetType(MultiSelector), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' WrappedList is a plain CLR property, so the control raises its own change notification for
    ''' bindings to see a rebuilt list.
    ''' </summary>
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Replaced with a new list on each rebuild and Nothing until ItemsSource first changes.
    ''' </summary>
    Private _WrappedList As List(Of ItemWrapper)

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(MultiSelector), New FrameworkPropertyMetadata(GetType(MultiSelector)))
    End Sub

    Public Sub New()
    End Sub

    Public Sub RaisePropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    Protected Overrides Sub OnItemsSourceChanged(oldValue As IEnumerable, newValue As IEnumerable)
        MyBase.OnItemsSourceChanged(oldValue, newValue)
        ' Only reassigning ItemsSource reaches this point. Adding or removing items inside the
        ' same collection does not rebuild the wrappers.
        WrapList()
    End Sub

    Private Sub WrapList()
        _WrappedList = New List(Of ItemWrapper)
        If ItemsSource IsNot Nothing Then
            For Each item In ItemsSource
                _WrappedList.Add(New ItemWrapper(Me, item))
            Next
        End If
        RaisePropertyChanged(NameOf(WrappedList))
    End Sub

    Public ReadOnly Property WrappedList As IEnumerable(Of ItemWrapper)
        Get
            Return _WrappedList
        End Get
    End Property

    Public Class ItemWrapper
        Inherits ObservableObject

        Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

        Private _SourceControl As MultiSelector
        Private _Item As Object


        Public Sub New(sourceControl As MultiSelector, item As Object)
            _SourceControl = sourceControl
            _Item = item
        End Sub

        Public ReadOnly Property Item As Object
            Get
                Return _Item
            End Get
        End Property
        Public Property IsSelected As Boolean
            Get
                Try
                    If _SourceControl.SelectedItems Is Nothing Then Return False
                    ' Membership uses the list's own Contains, so equal items share one selection
                    ' state.
                    Return _SourceControl.SelectedItems.Contains(Item)
                Catch e As Exception
                    log.Warn(e, "Getting IsSelected from ItemWrapper")
                    Return False
                End Try
            End Get
            Set(value As Boolean)
                ' Example: setting True on an item the list already holds adds nothing, which
                ' keeps duplicates out. Setting False on an absent item removes nothing.
                If _SourceControl.SelectedItems Is Nothing Then
                    ' There is no list to write to, so the item stays unselected.
                ElseIf value AndAlso Not _SourceControl.SelectedItems.Contains(Item) Then
                    _SourceControl.SelectedItems.Add(Item)
                ElseIf Not value AndAlso _SourceControl.SelectedItems.Contains(Item) Then
                    _SourceControl.SelectedItems.Remove(Item)
                End If
                ' Raised even when nothing changed, for example when SelectedItems is Nothing.
                ' Only this wrapper notifies: edits made to SelectedItems elsewhere do not update
                ' other wrappers' IsSelected.
                RaisePropertyChanged(Function() IsSelected)
            End Set
        End Property
    End Class

    Public Property CheckBoxStyle As Style
        Get
            Return GetValue(CheckBoxStyleProperty)
        End Get
        Set(value As Style)
            SetValue(CheckBoxStyleProperty, value)
        End Set
    End Property

    Public Property SelectedItems As IList
        Get
            Return GetValue(SelectedItemsProperty)
        End Get
        Set(value As IList)
            SetValue(SelectedItemsProperty, value)
        End Set
    End Property

End Class
