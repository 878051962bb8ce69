' Builds a set of statistic segments by drag and drop and counts a group of subjects against them.
' Dropping an IStatSource adds the segment it returns, and the remove command takes one out again;
' both go through the lazily created Segments collection. A count copies each segment's counter
' into Target's counter list in segment order and awaits the count over the subjects. Only then
' does each segment fetch its data.
Imports System.Collections.ObjectModel
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.CommandWpf
Imports GongSolutions.Wpf.DragDrop
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.ViewModel

Namespace ViewModel
    Public Class ViewCounterBag(Of TViewModel)
        Inherits ConfirmableViewModelBase(Of CounterBag(Of TViewModel))
        Implements IDropTarget

        Public ReadOnly Property Items As IEnumerable(Of IStatSource)
            Get
                Return _Items
            End Get
        End Property

        Public Sub New(modelObject As CounterBag(Of TViewModel))
            MyBase.New(modelObject, WPFServiceLocator.ViewWorkspace.WorkspaceContext, Nothing)
        End Sub

        Public Sub New(items As IEnumerable(Of IStatSource))
            Me.New(New CounterBag(Of TViewModel))
            _Items = items
        End Sub

        Public ReadOnly Property Segments As ObservableCollection(Of StatisticViewBase)
            Get
                If _Segments Is Nothing Then _Segments = New ObservableCollection(Of StatisticViewBase)
                Return _Segments
            End Get
        End Property

        Public Sub AddSegment(newSegment As StatisticViewBase)
            Segments.Add(newSegment)
        End Sub

        ''' <summary>
        ''' The False argument makes the command hold only a weak reference to the execute method's
        ''' target; the parameter is expected to be a non-generic list of subjects.
        ''' </summary>
        Private _CountNowCommand As ICommand = New RelayCommand(Of System.Collections.IEnumerable)(AddressOf CountNowExecute, False)
        Public ReadOnly Property CountNowCommand As ICommand
            Get
                Return _CountNowCommand
            End Get
        End Property

        Private _RemoveSegmentCommand As ICommand = New RelayCommand(Of StatisticViewBase)(AddressOf RemoveSegmentExecute, False)
        Public ReadOnly Property RemoveSegmentCommand As ICommand
            Get
                Return _RemoveSegmentCommand
            End Get
        End Property

        Private Sub RemoveSegmentExecute(obj As StatisticViewBase)
            Segments.Remove(obj)
        End Sub

        Public Sub DragOver(dropInfo As IDropInfo) Implements IDropTarget.DragOver
            ' Only IStatSource payloads get the Copy effect; anything else, including no data,
            ' shows None so the drop is refused.
            If dropInfo.Data IsNot Nothing AndAlso TypeOf dropInfo.Data Is IStatSource Then
                dropInfo.Effects = System.Windows.DragDropEffects.Copy
                Return
            End If
            dropInfo.Effects = System.Windows.DragDropEffects.None
        End Sub

        Public Sub Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop
            If dropInfo.Data IsNot Nothing AndAlso TypeOf dropInfo.Data Is IStatSource Then
                ' Duplicates are not checked, so each drop of the same source adds another
                ' segment.
                AddSegment(DirectCast(dropInfo.Data, IStatSource).GetCountSegment(Nothing))
            End If
        End Sub

        Private _SelectedStatSource As IStatSource

        Public Property SelectedStatSource As IStatSource
            Get
                Return _SelectedStatSource
            End Get
            Set(value As IStatSource)
                MyBase.Set(Of IStatSource)(NameOf(SelectedStatSource), _SelectedStatSource, value)
            End Set
        End Property

        Private _SelectedNumericSource As IStatSource

        Public Property SelectedNumericSource As IStatSource
            Get
                Return _SelectedNumericSource
            End Get
            Set(value As IStatSource)
                MyBase.Set(Of IStatSource)(NameOf(SelectedNumericSource), _SelectedNumericSource, value)
            End Set
        End Property

        Private _Segments As ObservableCollection(Of StatisticViewBase)
        Private _Items As IEnumerable(Of IStatSource)

        Public Async Function CountNowAsync(subjects As IEnumerable(Of TViewModel)) As Task
            ' Clearing first keeps the counters of removed segments from lingering, and stops a
            ' repeated count from adding each counter twice.
            Target.Counters.Clear()
            ' Each segment's Counter must convert to CounterEntryBase(Of TViewModel), or the cast
            ' throws while the range is added.
            Target.Counters.AddRange(From Segment In Segments Select CType(Segment.Counter, CounterEntryBase(Of TViewModel)))
            ' Count() walks the subjects once on its own before CountSubjectsAsync receives them.
            Dim count = Await Target.CountSubjectsAsync(subjects, subjects.Count)

            ' This runs only after the awaited count completes, so each segment reads counters
            ' that hold this run's results.
            For Each Segment In Segments
                Segment.GetData()
            Next
        End Function

        Private Async Sub CountNowExecute(items As System.Collections.IEnumerable)
            ' Cast converts elements lazily, so an element that is not a TViewModel throws during
            ' the count rather than at this call.
            Await CountNowAsync(items.Cast(Of TViewModel))
        End Sub
    End Class
End Namespace
