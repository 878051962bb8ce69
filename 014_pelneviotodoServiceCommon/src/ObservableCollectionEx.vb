Imports System.Collections.Specialized
Imports System.ComponentModel

Namespace Global.System.Collections.ObjectModel

    ''' <summary>
    ''' An ObservableCollection whose change notifications can be held back: DelayNotifications hands
    ''' out a stand-in collection; changes made through it (or to this collection) while it is open
    ''' raise nothing, and disposing it raises one Reset on this collection.
    ''' </summary>
    Public Class ObservableCollectionEx(Of T)
        Inherits ObservableCollection(Of T)
        Implements IDisposable

        Private _Owner As ObservableCollectionEx(Of T)
        Private _Delayed As Integer
        Private _Pending As Boolean

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(items As IEnumerable(Of T))
            MyBase.New(items)
        End Sub

        Private Sub New(owner As ObservableCollectionEx(Of T))
            MyBase.New(owner)
            _Owner = owner
        End Sub

        ''' <summary>
        ''' Returns a collection holding this one's items; what is added to or removed from it goes
        ''' into this collection silently until it is disposed, which raises one Reset here.
        ''' </summary>
        Public Function DelayNotifications() As ObservableCollectionEx(Of T)
            _Delayed += 1
            Return New ObservableCollectionEx(Of T)(Me)
        End Function

        ''' <summary>
        ''' Removes every item that matches and returns how many were removed.
        ''' </summary>
        Public Function RemoveAll(predicate As Predicate(Of T)) As Integer
            Dim removed = 0
            For i = Count - 1 To 0 Step -1
                If predicate(Me(i)) Then
                    RemoveAt(i)
                    removed += 1
                End If
            Next
            Return removed
        End Function

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            MyBase.InsertItem(index, item)
            If _Owner IsNot Nothing Then _Owner.InsertItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            If _Owner IsNot Nothing Then _Owner.RemoveItem(index)
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As T)
            MyBase.SetItem(index, item)
            If _Owner IsNot Nothing Then _Owner.SetItem(index, item)
        End Sub

        Protected Overrides Sub MoveItem(oldIndex As Integer, newIndex As Integer)
            MyBase.MoveItem(oldIndex, newIndex)
            If _Owner IsNot Nothing Then _Owner.MoveItem(oldIndex, newIndex)
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            If _Owner IsNot Nothing Then _Owner.ClearItems()
        End Sub

        Protected Overrides Sub OnCollectionChanged(e As NotifyCollectionChangedEventArgs)
            If _Delayed > 0 Then
                _Pending = True
            Else
                MyBase.OnCollectionChanged(e)
            End If
        End Sub

        Protected Overrides Sub OnPropertyChanged(e As PropertyChangedEventArgs)
            If _Delayed > 0 Then
                _Pending = True
            Else
                MyBase.OnPropertyChanged(e)
            End If
        End Sub

        Private Sub Release()
            _Delayed -= 1
            If _Delayed = 0 AndAlso _Pending Then
                _Pending = False
                OnPropertyChanged(New PropertyChangedEventArgs("Count"))
                OnPropertyChanged(New PropertyChangedEventArgs("Item[]"))
                OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
            End If
        End Sub

        ''' <summary>
        ''' Closes a collection handed out by DelayNotifications; for any other collection it does
        ''' nothing.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _Owner IsNot Nothing Then
                Dim owner = _Owner
                _Owner = Nothing
                owner.Release()
            End If
        End Sub

    End Class

End Namespace
