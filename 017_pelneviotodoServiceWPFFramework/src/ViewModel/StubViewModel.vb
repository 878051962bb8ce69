' Builds a test view model over an ObservableString model that gathers sample data and commands
' for exercising UI controls. It covers item lists, a schedule and timeline, a colour-marking
' calendar, drag-and-drop, a filtered number list, a Word document viewer and busy or message
' interactions. Its main moving part is a simulated item flow. Setting ItemFlow above zero starts
' an endless loop that adds numbers to SourceList. Each addition is enqueued into a TaskQueue
' whose action retries a randomly failing transfer until the number lands in TargetList on the UI
' thread. Changing any TestQueueSettings value discards the queue, so the next enqueue builds a
' new one from the current settings.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Text
Imports System.Threading
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.InteractionChoices
Imports pelnevio.Common.WPFControls
Imports pelnevio.Common.WPFControls.MDColor
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports pelnevio.todoService.ViewModel
Imports pelnevio.Common.WPFControls.EndlessCalendar
Imports GalaSoft.MvvmLight
Imports GongSolutions.Wpf.DragDrop
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Xml.Serialization
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.todoService.Common
Imports System.ComponentModel

Namespace ViewModel
    ''' <summary>
    ''' View model whose model is the ObservableString made by Descriptor; many of its members are
    ''' created on first read and then kept for the life of the instance.
    ''' </summary>
    Public Class StubViewModel
        Inherits ConfirmableObservableViewModelBase(Of ObservableString)
        ''' <summary>
        ''' Serialized under the XML type name UITests; StartText is stored as an attribute and
        ''' becomes the initial model text.
        ''' </summary>
        <XmlType("UITests")>
        Public Class Descriptor
            Inherits ViewModelDescriptorBase

            Public Sub New()
                ' Registers StubViewModel as the view model type this descriptor creates.
                MyBase.New(GetType(StubViewModel))
            End Sub

            <XmlAttribute()>
            Property StartText As String

            Protected Overrides Function _GetModel(context As WorkspaceContext) As Object
                ' The model is a fresh ObservableString seeded with StartText on every call, so no
                ' model state is shared between workspaces.
                Return New ObservableString(StartText)
            End Function
        End Class

        ''' <summary>
        ''' Schedule entry used by the schedule and timeline samples; it can be shifted in
        ''' quarter-hour steps and reports the shift through PropertyChanged.
        ''' </summary>
        Public Class ScheduleTest
            Implements ITimelineItem, IFindable, INotifyPropertyChanged

            Public Sub New(name As String)
                ' The display text is fixed at construction, so later moves do not update the
                ' label.
                _DisplayName = AsyncString.StaticString(name)
            End Sub

            ''' <summary>
            ''' Toggled on every move rather than set once, so each move changes its value and
            ''' raises a real change notification.
            ''' </summary>
            Private _HasChanged As Boolean = False
            ''' <summary>
            ''' Bound command whose integer parameter is the number of quarter hours to shift the
            ''' entry.
            ''' </summary>
            Private _MoveCommand As New RelayCommand(Of Integer)(AddressOf MoveBy)
            Private _DisplayName As AsyncString

            Public ReadOnly Property DisplayName As AsyncString
                Get
                    Return _DisplayName
                End Get
            End Property

            Public Property BeginDate As Date Implements ITimelineItem.BeginDate

            Public Property EndDate As Date Implements ITimelineItem.EndDate

            ''' <summary>
            ''' Shifts both ends by the same amount, so the duration is kept; for example MoveBy(-2)
            ''' moves a 09:00–10:00 entry to 08:30–09:30.
            ''' </summary>
            Public Sub MoveBy(quarterHours As Integer)
                BeginDate = BeginDate.AddMinutes(quarterHours * 15)
                EndDate = EndDate.AddMinutes(quarterHours * 15)

                ' BeginDate and EndDate are auto-properties that raise nothing themselves, so this
                ' call is what tells bindings about the move.
                PropagateChange()
            End Sub

            Public ReadOnly Property MoveCommand As RelayCommand(Of Integer)
                Get
                    Return _MoveCommand
                End Get
            End Property

            Public ReadOnly Property HasChanged As Boolean
                Get
                    Return _HasChanged
                End Get
            End Property

            Private Sub PropagateChange()
                ' Flips the flag so the third notification always carries a changed value.
                _HasChanged = Not _HasChanged
                RaisePropertyChanged("BeginDate")
                RaisePropertyChanged("EndDate")
                RaisePropertyChanged("HasChanged")
            End Sub

            Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged


            ''' <summary>
            ''' Public so outside code can raise notifications for this entry; the event is raised
            ''' with the entry itself as sender.
            ''' </summary>
            Public Sub RaisePropertyChanged(PropertyName As String)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
            End Sub

            ''' <summary>
            ''' Every search pattern is treated as a full match, so search keeps every entry.
            ''' </summary>
            Public Function Matches(pattern As SearchPattern) As Double Implements IFindable.Matches
                Return 1
            End Function
        End Class

        ''' <summary>
        ''' Calendar test backend that colours selected date ranges and serves a brush for each day,
        ''' cached per day so bound cells reuse one async value.
        ''' </summary>
        Public Class TestCalendar
            Inherits ObservableObject
            Implements IDateSelectionHandler(Of CalendarMouseInteraction), IDateInformationProvider

            Public Class DateInfo
                ''' <summary>
                ''' Holder for a single colour name.
                ''' </summary>
                Public Property Color As MDColorNames
            End Class

            ''' <summary>
            ''' Cache of per-day async values keyed by the Ticks of the date at midnight, so
            ''' different times on one day share an entry.
            ''' </summary>
            Private _AsyncValues As New Dictionary(Of Long, AsyncValue)
            ''' <summary>
            ''' Text form of all current colour selections, refreshed through the CurrentData
            ''' notification in Selected.
            ''' </summary>
            Public ReadOnly Property CurrentData As String
                Get
                    Return Selections.ToString
                End Get
            End Property

            Public ReadOnly Property DateInfoAsync(d As Date) As IAsyncValue(Of Object) Implements IDateInformationProvider.DateInfoAsync
                Get
                    ' Drops the time of day so, for example, 10:30 and 18:00 on one date map to
                    ' the same key.
                    Dim ticks = d.Date.Ticks
                    If Not _AsyncValues.ContainsKey(ticks) Then
                        ' The loader captures the date and is called again whenever LoadValueAsync
                        ' runs, which lets BumpDataUpdate refresh a day without replacing the
                        ' cached object.
                        _AsyncValues(ticks) = New AsyncValue(Function() _GetData(d.Date))
                    End If

                    Return _AsyncValues(ticks)
                End Get
            End Property

            Private Function _GetData(fromDate As Date) As Task(Of Object)
                ' Days without a selection get a transparent brush, so the cell background shows
                ' through.
                Dim res As Brush = New SolidColorBrush With {.Color = Colors.Transparent}

                If Selections.Contains(fromDate) Then
                    ' The colour name stored for the range holding this date is turned into its
                    ' brush.
                    Dim _color = pelnevio.Common.WPFControls.MDColor.MDColor(Selections.GetData(fromDate))
                    res = _color.Brush
                End If
                ' The result is computed synchronously and wrapped in a completed task to fit the
                ' async value contract.
                _GetData = Task.FromResult(Of Object)(res)
            End Function

            ''' <summary>
            ''' Holds colour-tagged date ranges; because the ranges are exclusive, adding a range
            ''' takes over those days from earlier selections, which is how re-marking changes a
            ''' day's colour.
            ''' </summary>
            Private _Selections As New ExclusiveDateRanges(Of MDColorNames)
            Public ReadOnly Property Selections As ExclusiveDateRanges(Of MDColorNames)
                Get
                    Return _Selections
                End Get
            End Property

            ''' <summary>
            ''' Colour given to the next selection; it starts as deep orange.
            ''' </summary>
            Public Property SelectedColor As MDColorNames = MDColorNames.deep_orange
            ''' <summary>
            ''' Builds a range from the clicked date according to the clicked area, stores it with
            ''' SelectedColor, then reloads the affected days and announces the new CurrentData.
            ''' </summary>
            Public Function Selected(selectedDate As Date, token As CalendarMouseInteraction) As Boolean Implements IDateSelectionHandler(Of CalendarMouseInteraction).Selected
                Dim selection As New DateRange With {.BeginDate = selectedDate}

                Select Case token.Area
                    Case CalendarSelectionAreas.SingleDay
                        ' A day click covers only that date.
                        selection.EndDate = selectedDate
                    Case CalendarSelectionAreas.Week
                        ' A week click covers five days from the clicked date, or seven when Shift
                        ' is held; for example a Monday click gives Monday to Friday, or Monday to
                        ' Sunday with Shift.
                        If token.MouseState.Modifier.HasFlag(todoService.Common.KeyboardModifiers.ShiftKey) Then
                            selection.EndDate = selectedDate.AddDays(6)
                        Else
                            selection.EndDate = selectedDate.AddDays(4)
                        End If
                    Case CalendarSelectionAreas.Month
                        ' A month click runs up to the day before the same date next month; for
                        ' example 15 January gives 15 January to 14 February.
                        selection.EndDate = selectedDate.AddMonths(1).AddDays(-1)
                End Select

                _Selections.AddRange(selection, SelectedColor)
                BumpDataUpdate(selection)
                RaisePropertyChanged("CurrentData")
                ' Always reports the selection as handled.
                Return True
            End Function

            Public Function Selected(dateRange As DateRange, token As CalendarMouseInteraction) As Boolean Implements IDateSelectionHandler(Of CalendarMouseInteraction).Selected
                Throw New NotImplementedException()
            End Function

            ''' <summary>
            ''' Untyped interface entry that casts the token and forwards to the typed overload, so
            ''' a token of another type fails the cast.
            ''' </summary>
            Public Function Selected(selectedDate As Date, token As Object) As Boolean Implements IDateSelectionHandler.Selected
                Return Selected(selectedDate, DirectCast(token, CalendarMouseInteraction))
            End Function

            ''' <summary>
            ''' Untyped interface entry that forwards to the typed range overload after the same
            ''' cast.
            ''' </summary>
            Public Function Selected(dateRange As DateRange, token As Object) As Boolean Implements IDateSelectionHandler.Selected
                Return Selected(dateRange, DirectCast(token, CalendarMouseInteraction))
            End Function

            Public Sub Visible(lowestDate As Date, highestDate As Date) Implements IDateSelectionHandler.Visible
                Throw New NotImplementedException()
            End Sub

            ''' <summary>
            ''' Declines every registration token.
            ''' </summary>
            Public Function Register(token As String) As Boolean Implements IDateInformationProvider.Register
                Return False
            End Function

            ''' <summary>
            ''' Async Sub, so callers do not wait for it; each day in the range is reloaded one
            ''' after another, so the calendar picks up the new colours day by day.
            ''' </summary>
            Private Async Sub BumpDataUpdate(affectedRange As DateRange)
                For Each day As Date In affectedRange.GetDates()
                    ' The cast holds because DateInfoAsync only ever stores AsyncValue instances;
                    ' using it also creates cache entries for days not yet shown.
                    Await DirectCast(DateInfoAsync(day), AsyncValue).LoadValueAsync()
                Next day
            End Sub
        End Class

        ''' <summary>
        ''' Drop target for the drag-and-drop sample that accepts any data as a copy.
        ''' </summary>
        Public Class TestDropper
            Inherits ObservableObject
            Implements IDropTarget

            Public Sub DragOver(dropInfo As IDropInfo) Implements IDropTarget.DragOver
                ' Highlights the target and offers a copy effect for every drag, whatever the
                ' data.
                dropInfo.DropTargetAdorner = DropTargetAdorners.Highlight
                dropInfo.Effects = DragDropEffects.Copy
            End Sub

            Public Sub Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop
                ' Shows the dropped data's text in a message box; nothing is stored.
                MsgBox(String.Format("Dropped {0}", dropInfo.Data.ToString))
            End Sub
        End Class

        Private _Dropper1 As New TestDropper
        Public ReadOnly Property Dropper1 As TestDropper
            Get
                Return _Dropper1
            End Get
        End Property
        Private _Numbers As New NumberWrapper
        Public ReadOnly Property Numbers As NumberWrapper
            Get
                Return _Numbers
            End Get
        End Property

        ''' <summary>
        ''' Passes everything to the base class; the sample members below need no setup here because
        ''' they build themselves when first read.
        ''' </summary>
        Public Sub New(modelObject As ObservableString, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
            MyBase.New(modelObject, displayContext, desc)
        End Sub

        Private _MySelectedItems As ObservableCollection(Of String)
        Public ReadOnly Property MySelectedItems As ObservableCollection(Of String)
            Get
                ' Starts with a selection that is a subset of MyChoiceOfItems, so a multi-select
                ' control shows two preselected entries.
                If _MySelectedItems Is Nothing Then _MySelectedItems = New ObservableCollection(Of String) From {"Eins", "Vier"}
                Return _MySelectedItems
            End Get
        End Property

        Private _MyChoiceOfItems As List(Of String)
        Public ReadOnly Property MyChoiceOfItems As IEnumerable
            Get
                ' Choice list created on first read; it is typed as IEnumerable for binding, but
                ' the same list instance is returned each time.
                If _MyChoiceOfItems Is Nothing Then _MyChoiceOfItems = New List(Of String) From {"Eins", "Zwo", "Drei", "Vier", "Fünf"}
                Return _MyChoiceOfItems
            End Get
        End Property

        ''' <summary>
        ''' ID generator used by the unique-ID test: it starts at a fixed first ID and makes each
        ''' later ID by adding a random step.
        ''' </summary>
        Public Class MatrikelNummerFactory
            Inherits UniqIDFactory(Of Long)

            Public Sub New()
            End Sub

            ''' <summary>
            ''' Shared instance handed to ServiceDB.UniqID, so every call uses the same factory.
            ''' </summary>
            Private Shared _Instance As New MatrikelNummerFactory

            Private _FirstID As Long = 100075698

            Public Overrides ReadOnly Property FirstID As Long
                Get
                    Return _FirstID
                End Get
            End Property

            Public Overrides Function NextID(currentID As Long) As Long
                ' Each ID adds a random step between the given bounds to the current one, so IDs
                ' rise in uneven steps and never repeat in value.
                Return currentID + Helpers.RandomNumber(111, 333)
            End Function

            Public Shared ReadOnly Property Instance As MatrikelNummerFactory
                Get
                    Return _Instance
                End Get
            End Property
        End Class
        ''' <summary>
        ''' Number list sample with an even-only filter and add/remove commands driven by the single
        ''' ToRemove value.
        ''' </summary>
        Public Class NumberWrapper
            Inherits ObservableObject

            Private _Numbers As ObservableCollection(Of Integer)
            Public ReadOnly Property Numbers As IEnumerable(Of Integer)
                Get
                    If _Numbers Is Nothing Then
                        ' Created on first read of Numbers; the commands and the view work on this
                        ' same collection.
                        _Numbers = New ObservableCollection(Of Integer) From {1, 2, 3, 4, 5, 6, 7, 8, 9}
                    End If

                    Return _Numbers
                End Get
            End Property

            ''' <summary>
            ''' Value used by both commands: RemoveCommand removes it and AddCommand appends it.
            ''' </summary>
            Public Property ToRemove As Integer

            Private _EvenOnly As Boolean
            Public Property EvenOnly As Boolean
                Get
                    Return _EvenOnly
                End Get
                Set(value As Boolean)
                    ' Refreshes the view only when the value really changes, since filters are not
                    ' re-run automatically when a flag they read changes.
                    If [Set](Function() EvenOnly, _EvenOnly, value) Then
                        NumbersView.Refresh()
                    End If
                End Set
            End Property

            Private _NumbersViewSource As CollectionViewSource
            Public ReadOnly Property NumbersView As ICollectionView
                Get
                    If _NumbersViewSource Is Nothing Then
                        ' The view source is built once over the observable collection, so adds
                        ' and removes show up in the view without rebuilding it.
                        _NumbersViewSource = New CollectionViewSource With {
                .Source = Numbers
            }
                        ' The filter handler is attached once together with the source, so it is
                        ' never added twice.
                        AddHandler _NumbersViewSource.Filter, AddressOf _FilterNumber
                    End If

                    Return _NumbersViewSource.View
                End Get
            End Property

            Private Sub _FilterNumber(sender As Object, e As FilterEventArgs)
                ' With the flag off every number passes; for example 3 is shown.
                If Not EvenOnly Then
                    e.Accepted = True
                    Exit Sub
                End If

                ' With the flag on only even numbers pass: 4 Mod 2 = 0 is accepted and 3 is
                ' hidden.
                e.Accepted = (CType(e.Item, Integer) Mod 2 = 0)
            End Sub

            Private _RemoveCommand As ICommand = New RelayCommand(Sub()
                                                                      ' ObservableCollection.Remove drops the first
                                                                      ' matching item and does nothing when the value is
                                                                      ' absent.
                                                                      _Numbers.Remove(ToRemove)
                                                                  End Sub)
            Public ReadOnly Property RemoveCommand As ICommand
                Get
                    Return _RemoveCommand
                End Get
            End Property

            Private _AddCommand As ICommand = New RelayCommand(Sub()
                                                                   ' Appends even when the value is already present, so
                                                                   ' duplicates can appear.
                                                                   _Numbers.Add(ToRemove)
                                                               End Sub)
            Public ReadOnly Property AddCommand As ICommand
                Get
                    Return _AddCommand
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Bound command whose integer parameter is the number of IDs to request.
        ''' </summary>
        Private _TestUniqIDCommand As New RelayCommand(Of Integer)(AddressOf _TestUniqIDs, False)

        ''' <summary>
        ''' Async Sub run by the command; errors are shown in a message box instead of being passed
        ''' on, and IDs appear only after all of them have been fetched.
        ''' </summary>
        Private Async Sub _TestUniqIDs(obj As Integer)
            Try
                Dim sb As New StringBuilder

                For i = 1 To obj
                    ' Requests IDs one at a time under the key matrikelnummer, awaiting each
                    ' before the next, with the shared factory deciding the first and following
                    ' values.
                    Dim val As Long = Await TodoServiceLocator.ServiceDB.UniqID("matrikelnummer", MatrikelNummerFactory.Instance)
                    sb.AppendLine(val.ToString)
                Next i
                MsgBox(sb.ToString)
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        End Sub
        Public ReadOnly Property TestUniqIDCommand As RelayCommand(Of Integer)
            Get
                Return _TestUniqIDCommand
            End Get
        End Property

        ''' <summary>
        ''' Builds numbered labels from 1 to count; a count of 0 gives an empty list, and 3 gives
        ''' Item No. 1 to Item No. 3.
        ''' </summary>
        Public Function MakeList(count As Integer) As List(Of String)
            MakeList = New List(Of String)
            For i = 1 To count
                MakeList.Add("Item No. " & i)
            Next i
        End Function

        ''' <summary>
        ''' Creates random entries for one day: each hour from 6 to 20 may get an entry starting on
        ''' the full hour.
        ''' </summary>
        Public Function MakeScheduleItems(day As Date) As IEnumerable(Of ScheduleTest)
            Dim res As New List(Of ScheduleTest)

            For h = 6 To 20
                Dim ind = Helpers.RandomNumber(0, 7)

                ' Only draws above 2 make an entry, and the drawn number also sets the length in
                ' quarter hours; for example 4 gives an entry from 09:00 to 10:00.
                If ind > 2 Then
                    Dim start = New DateTime(day.Year, day.Month, day.Day, h, 0, 0)
                    ' The label combines weekday and 12-hour clock time of the start.
                    res.Add(New ScheduleTest(start.ToString("ddd hh:mm")) With {
                        .BeginDate = start,
                        .EndDate = start.AddMinutes(15 * ind)
                    })
                End If
            Next h

            Return res
        End Function

        ''' <summary>
        ''' Field initializers run for each instance, so every view model gets its own sample lists.
        ''' </summary>
        Private _NoItems As IEnumerable = MakeList(0)
        Public ReadOnly Property NoItems As IEnumerable
            Get
                Return _NoItems
            End Get
        End Property

        Private _OneItem As IEnumerable = MakeList(1)
        Public ReadOnly Property OneItem As IEnumerable
            Get
                Return _OneItem
            End Get
        End Property

        Private _ManyItems As IEnumerable = MakeList(20)
        Public ReadOnly Property ManyItems As IEnumerable
            Get
                Return _ManyItems
            End Get
        End Property

        ''' <summary>
        ''' Kept as Nothing, not an empty list, so bindings can be tested against a null source
        ''' beside NoItems.
        ''' </summary>
        Private _NoItemsOrAnything As IEnumerable = Nothing
        Public ReadOnly Property NoItemsOrAnything As IEnumerable
            Get
                Return _NoItemsOrAnything
            End Get
        End Property

        Private _SelectionTest As New SelectionTest
        Public ReadOnly Property SelectionTest As SelectionTest
            Get
                Return _SelectionTest
            End Get
        End Property

        Private _ScheduleItems As List(Of ScheduleTest)
        Public ReadOnly Property ScheduleItems As IEnumerable(Of ScheduleTest)
            Get
                ' Built once on first read, so the random entries stay stable across later reads.
                If _ScheduleItems Is Nothing Then
                    _ScheduleItems = New List(Of ScheduleTest)

                    Dim startDate = Date.Now
                    ' Covers yesterday, today and tomorrow relative to the time of the first read.
                    For d = -1 To 1
                        _ScheduleItems.AddRange(MakeScheduleItems(startDate.AddDays(d)))
                    Next d
                End If

                Return _ScheduleItems
            End Get
        End Property

        Private _Range As IntDateRange
        Public ReadOnly Property TimelineTestItems As IEnumerable(Of ITimelineItem)
            Get
                ' Built once on first read: six consecutive ranges tagged 1 to 6, each a few days
                ' long with a gap of a few days before the next.
                If _Range Is Nothing Then
                    _Range = New IntDateRange
                    Dim startDate = Date.Now
                    For i = 1 To 6
                        Dim endDate = startDate.AddDays(Helpers.RandomNumber(1, 5))
                        _Range.AddRange(startDate, endDate, i)
                        ' The next range starts after the previous end plus a random gap, so the
                        ' ranges do not overlap.
                        startDate = endDate.AddDays(Helpers.RandomNumber(1, 3))
                    Next i
                End If

                ' Exposes the value of each stored range; each is cast to ITimelineItem when
                ' enumerated.
                Return _Range.Ranges.Select(Function(R) R.Value)
            End Get
        End Property


        Private _SourceList As New ObservableCollection(Of Integer)
        Private _TargetList As New ObservableCollection(Of Integer)


        Public ReadOnly Property SourceList As ObservableCollection(Of Integer)
            Get
                Return _SourceList
            End Get
        End Property
        Public ReadOnly Property TargetList As ObservableCollection(Of Integer)
            Get
                Return _TargetList
            End Get
        End Property

        ''' <summary>
        ''' Handler attached by StartEndless; every number added to SourceList becomes a job in the
        ''' test queue, and removals carry no new items, so they are ignored.
        ''' </summary>
        Private Sub OnSourceListChanged(sender As Object, e As NotifyCollectionChangedEventArgs)

            If e.NewItems IsNot Nothing Then
                For Each _newItem As Integer In e.NewItems
                    ' Reading TestQueue here builds the queue on demand, including after a
                    ' settings change has discarded it.
                    TestQueue.Enqueue(_newItem)
                Next _newItem
            End If
        End Sub

        ''' <summary>
        ''' Bindable flag that starts true and raises its notification on every assignment, even
        ''' when the value does not change.
        ''' </summary>
        Private _IsFlowRunning As Boolean = True

        Public Property IsFlowRunning As Boolean
            Get
                Return _IsFlowRunning
            End Get
            Set(value As Boolean)
                _IsFlowRunning = value
                RaisePropertyChanged("IsFlowRunning")
            End Set
        End Property

        Private _TestQueueIndex As Integer = 0

        ''' <summary>
        ''' Adds the next sequence number to SourceList; the CollectionChanged handler then enqueues
        ''' it.
        ''' </summary>
        Private Sub TriggerEnqueueAction()
            _TestQueueIndex += 1
            Dim count = _TestQueueIndex
            ' The value is copied before adding so the number added matches the counter at this
            ' step.
            SourceList.Add(count)
            RaisePropertyChanged("ActionCount")
        End Sub

        Public ReadOnly Property ActionCount As Integer
            Get
                Return _TestQueueIndex
            End Get
        End Property

        Private _ItemFlow As Integer
        Private _Running As Boolean

        ''' <summary>
        ''' Setting a positive flow starts the feeder loop once; later changes only alter the rate
        ''' the running loop reads.
        ''' </summary>
        Public Property ItemFlow As Integer
            Get
                Return _ItemFlow
            End Get
            Set(value As Integer)
                If value <> _ItemFlow Then
                    _ItemFlow = value
                    RaisePropertyChanged("ItemFlow")

                    ' _Running keeps a second loop from starting; setting ItemFlow to zero or
                    ' below does not stop the loop, it just waits in one-second steps.
                    If _ItemFlow > 0 AndAlso Not _Running Then
                        _Running = True
                        StartEndless()
                    End If
                End If
            End Set
        End Property

        Private _TestQueue As TaskQueue(Of Integer)
        Private ReadOnly Property TestQueue As TaskQueue(Of Integer)
            Get
                If _TestQueue Is Nothing Then
                    ' Queue built from the current settings: items go to TestQueueAction, lock
                    ' changes go to TestQueueLocker, and start delay, parallel count and
                    ' per-action delay come from MyTestQueueSettings.
                    _TestQueue = New TaskQueue(Of Integer)(AddressOf TestQueueAction,
                                                              AddressOf TestQueueLocker,
                                                              MyTestQueueSettings.StartDelay,
                                                              True,
                                                              MyTestQueueSettings.Parallel,
                                                              MyTestQueueSettings.ActionDelay)
                End If

                Return _TestQueue
            End Get
        End Property

        Private _MyTestQueueSettings As TestQueueSettings
        Public ReadOnly Property MyTestQueueSettings As TestQueueSettings
            Get
                If _MyTestQueueSettings Is Nothing Then
                    _MyTestQueueSettings = New TestQueueSettings
                    ' Subscribes to the settings' PropertyChanged so any change resets the queue.
                    Dim notifier As INotifyPropertyChanged = _MyTestQueueSettings
                    If notifier IsNot Nothing Then
                        AddHandler notifier.PropertyChanged, AddressOf OnSettingsChanged
                    End If
                End If

                Return _MyTestQueueSettings
            End Get
        End Property

        Private Sub OnSettingsChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Drops the cached queue so the next item added builds a new one with the changed
            ' settings.
            _TestQueue = Nothing
        End Sub

        Private _Locked As Boolean = False

        ''' <summary>
        ''' Callback given to the queue; it only records the lock state the queue reports.
        ''' </summary>
        Private Sub TestQueueLocker(obj As Boolean)
            _Locked = obj
        End Sub

        ''' <summary>
        ''' Moves a number from SourceList to TargetList; both are bound to the UI, so this must run
        ''' on the UI thread.
        ''' </summary>
        Private Sub TransferItem(obj As Integer)
            SourceList.Remove(obj)
            TargetList.Add(obj)
        End Sub

        ''' <summary>
        ''' Retry wrapper that repeats an action only when it throws DivideByZeroException, the
        ''' failure TransferOrBreak uses to simulate errors.
        ''' </summary>
        Private RetryAction As New RetryInvoker(New RetryInvoker.RetryOptions With {
                                                .RetryOnExceptions = {GetType(DivideByZeroException)}
                                                })


        ''' <summary>
        ''' Queue action: runs the transfer through the retry wrapper so simulated failures are
        ''' retried instead of ending the job.
        ''' </summary>
        Private Async Function TestQueueAction(obj As Integer) As Task
            Await RetryAction.InvokeAsyncActionWithRetry(AddressOf TransferOrBreak,
                                                         obj)
        End Function

        Private Async Function TransferOrBreak(arg As Integer) As Task
            ' Random delay to simulate work before the outcome is chosen.
            Await Task.Delay(Helpers.RandomNumber(80, 240))

            ' Random simulated failure; the retry wrapper is set to retry this exception type.
            If Helpers.RandomNumber(1, 2) = 1 Then Throw New DivideByZeroException

            ' The queue action may run off the UI thread, so the transfer is sent to the
            ' dispatcher to change the bound collections there.
            GalaSoft.MvvmLight.Threading.DispatcherHelper.CheckBeginInvokeOnUI(
            Sub()
                TransferItem(arg)
            End Sub)
        End Function

        ''' <summary>
        ''' Shows the command parameter text in a message box.
        ''' </summary>
        Private _StubCommand As New RelayCommand(Of String)(Sub(text) MsgBox(text), False)

        Public ReadOnly Property StubCommand As RelayCommand(Of String)
            Get
                Return _StubCommand
            End Get
        End Property

        Private _ClearResultsCommand As New RelayCommand(AddressOf ClearResultsExecute, False)
        Public ReadOnly Property ClearResultsCommand As RelayCommand
            Get
                Return _ClearResultsCommand
            End Get
        End Property

        ''' <summary>
        ''' Clears only TargetList and resets the counter, so later items start again at 1 while
        ''' items still in SourceList stay there.
        ''' </summary>
        Private Sub ClearResultsExecute()
            _TargetList.Clear()
            _TestQueueIndex = 0
        End Sub

        ''' <summary>
        ''' Command that always throws, for testing exception handling from a bound command.
        ''' </summary>
        Private _ThrowExceptionTest As New RelayCommand(Sub()
                                                            Throw New DivideByZeroException
                                                        End Sub, False)
        Public ReadOnly Property ThrowExceptionTest As RelayCommand
            Get
                Return _ThrowExceptionTest
            End Get
        End Property

        ''' <summary>
        ''' Command whose integer parameter, 1 to 6, picks which busy or message interaction to
        ''' show.
        ''' </summary>
        Private _TestApplicationBusy As New RelayCommand(Of Integer)(AddressOf TestApplicationBusyExecute, False)

        Public ReadOnly Property TestApplicationBusy As RelayCommand(Of Integer)
            Get
                Return _TestApplicationBusy
            End Get
        End Property

        Private _EditorTestText As String = "Ein Testtext"
        Public Property EditorTestText As String
            Get
                Return _EditorTestText
            End Get
            Set(value As String)
                ' Raises EditorTestText only when the value really changes.
                [Set]("EditorTestText", _EditorTestText, value)
            End Set
        End Property

        Public Property RTFTest As String = "{\rtf1\ansi\ansicpg1252\uc1\htmautsp\deff2{\fonttbl{\f0\fcharset0 Times New Roman;}{\f2\fcharset0 SegoeUI;}}{\colortbl\red0\green0\blue0;\red255\green255\blue255;}\loch\hich\dbch\pard\plain\ltrpar\itap0{\lang1033\fs21\f2\cf0 \cf0\ql{\f2 {\lang1031\ltrch ei}{\lang1031\b\ltrch nfa}{\lang1031\ltrch ch}\li0\ri0\sa0\sb0\fi0\ql\par}}}"

        ''' <summary>
        ''' Shows the raw RTFTest text in a message box.
        ''' </summary>
        Public ReadOnly Property TestMessageCommand As RelayCommand = New RelayCommand(Sub()
                                                                                           MsgBox(RTFTest)
                                                                                       End Sub, False)

        Public ReadOnly Property AllDataStates As IEnumerable(Of DBItemMessages.DataStates)
            Get
                ' Lists every data state that has an icon in the converter's icon map.
                Return ViewObjectStateToIconConverter.Icons.Keys
            End Get
        End Property

        Private _TestSelectionHandler As New TestCalendar
        Public ReadOnly Property TestSelectionHandler As TestCalendar
            Get
                Return _TestSelectionHandler
            End Get
        End Property

        Private _WordTest As New WordTestClass
        Public ReadOnly Property WordTest As WordTestClass
            Get
                Return _WordTest
            End Get
        End Property

        ''' <summary>
        ''' Loads a Word document chosen by file name and exposes its main part as raw and
        ''' simplified XML.
        ''' </summary>
        Public Class WordTestClass
            Inherits ObservableObject

            Private _Filename As String
            Public Property Filename As String
                Get
                    Return _Filename
                End Get
                Set(value As String)
                    ' Setting a new file name reloads right away; setting the same name again does
                    ' nothing.
                    If [Set](Function() Filename, _Filename, value) Then
                        ReloadNow()
                    End If
                End Set
            End Property

            Private Sub ReloadNow()
                ' An empty or missing name leaves the current document in place.
                If String.IsNullOrEmpty(_Filename) Then Exit Sub
                ' Reads the file into a new document, then notifies the three XML views, which are
                ' computed in their getters.
                [Set](Function() WordDocument, _DocX, New OpenXmlPowerTools.WmlDocument(_Filename))
                RaisePropertyChanged(Function() XML)
                RaisePropertyChanged(Function() XMLClean)
                RaisePropertyChanged(Function() XMLCleanText)
            End Sub

            Private _DocX As OpenXmlPowerTools.WmlDocument
            Public ReadOnly Property WordDocument As OpenXmlPowerTools.WmlDocument
                Get
                    Return _DocX
                End Get
            End Property
            Private Function OutName() As String
                Return Filename & "_new.docx"
            End Function

            Public ReadOnly Property XML As String
                Get
                    ' Text of the loaded document's main part, read from WordDocument on each get.
                    Return WordDocument.MainDocumentPart.ToString
                End Get
            End Property

            Private _CleanDoc As OpenXmlPowerTools.WmlDocument
            Public ReadOnly Property XMLClean As String
                Get
                    ' Simplifies the document anew on every read: revisions are accepted, and
                    ' bookmarks, comments, content controls, proofing, rsid data, smart tags and
                    ' soft hyphens are removed. Notes and field codes are kept and tabs become
                    ' spaces.
                    _CleanDoc = WordDocument.SimplifyMarkup(New OpenXmlPowerTools.SimplifyMarkupSettings With {
                        .AcceptRevisions = True,
                        .RemoveBookmarks = True,
                        .RemoveComments = True,
                        .RemoveContentControls = True,
                        .RemoveEndAndFootNotes = False,
                        .RemoveFieldCodes = False,
                        .RemoveLastRenderedPageBreak = True,
                        .RemovePermissions = True,
                        .RemoveProof = True,
                        .RemoveRsidInfo = True,
                        .RemoveSmartTags = True,
                        .RemoveSoftHyphens = True,
                        .ReplaceTabsWithSpaces = True,
                        .RemoveGoBackBookmark = True
                        })

                    ' The simplified main part is passed to TextTemplate.Test, and its result is
                    ' what gets shown.
                    Return TextTemplate.Test(_CleanDoc.MainDocumentPart.ToString)
                End Get
            End Property

            Public ReadOnly Property XMLCleanText As String
                Get
                    Return "No Doc created"
                End Get
            End Property

            Private _LoadFileCommand As RelayCommand = New RelayCommand(Sub()
                                                                            ' Opens a picker limited to .docx files; cancelling
                                                                            ' gives an empty result and leaves Filename
                                                                            ' unchanged.
                                                                            Dim chosen = FileEncryption.ChooseFile("Word 2007+ File|*.docx")
                                                                            If Not String.IsNullOrEmpty(chosen) Then Filename = chosen
                                                                        End Sub, False)
            Public ReadOnly Property LoadFileCommand As RelayCommand
                Get
                    Return _LoadFileCommand
                End Get
            End Property

            ''' <summary>
            ''' Reloads the current file from disk, for example after it was changed outside the
            ''' program.
            ''' </summary>
            Private _ReloadCommand As RelayCommand = New RelayCommand(AddressOf ReloadNow, False)
            Public ReadOnly Property ReloadCommand As RelayCommand
                Get
                    Return _ReloadCommand
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Settings for the test queue; each setter raises PropertyChanged only on a real change,
        ''' and that triggers the queue reset in StartEndless's owner.
        ''' </summary>
        Public Class TestQueueSettings
            Inherits ObservableObject

            ''' <summary>
            ''' Start delay passed to the TaskQueue constructor.
            ''' </summary>
            Private _StartDelay As Integer = 500
            Public Property StartDelay As Integer
                Get
                    Return _StartDelay
                End Get
                Set(value As Integer)
                    [Set](Function() StartDelay, _StartDelay, value)
                End Set
            End Property

            ''' <summary>
            ''' Parallel count passed to the TaskQueue constructor.
            ''' </summary>
            Private _Parallel As Integer = 1
            Public Property Parallel As Integer
                Get
                    Return _Parallel
                End Get
                Set(value As Integer)
                    [Set](Function() Parallel, _Parallel, value)
                End Set
            End Property

            ''' <summary>
            ''' Per-action delay passed to the TaskQueue constructor.
            ''' </summary>
            Private _ActionDelay As Integer = 20
            Public Property ActionDelay As Integer
                Get
                    Return _ActionDelay
                End Get
                Set(value As Integer)
                    [Set](Function() ActionDelay, _ActionDelay, value)
                End Set
            End Property


        End Class
        ''' <summary>
        ''' Async Sub run by the TestApplicationBusy command. Values 1 and 2 ask through the main
        ''' view model and 3 and 4 through this view model. 5 and 6 show progress overlays, and only
        ''' 1 to 4 yield a result to display.
        ''' </summary>
        Private Async Sub TestApplicationBusyExecute(obj As Integer)
            Dim result As InteractionChoices.InteractionChoice = Nothing

            Select Case obj
                Case 1
                    result = Await WPFServiceLocator.MainViewModel.WaitForInteraction(MessageboxInteractor.OkOnly("Hallo"))
                Case 2
                    result = Await WPFServiceLocator.MainViewModel.WaitForInteraction(MessageboxInteractor.OkCancel("Hallo", "Wenn Sie möchten, geht es weiter"))
                Case 3
                    result = Await WaitForInteraction(MessageboxInteractor.OkOnly("Hallo"))
                Case 4
                    result = Await WaitForInteraction(MessageboxInteractor.OkCancel("Hallo", "Wenn Sie möchten, geht es weiter"))

                Case 5
                    ' Indeterminate busy overlay that this code clears after three seconds.
                    AsyncInteraction(ProgressInteractor.Indeterminate("Warte mal...", "", "", False))
                    Await Task.Delay(3000)
                    NotBusy()
                Case 6
                    ' Exact progress overlay that can be cancelled; NotBusy is passed as its
                    ' cancel action.
                    Dim prog = AsyncInteraction(ProgressInteractor.Exact("Immer weiter...",
                                                                         "timer-sand",
                                                                         "Wenn Sie nicht mehr warten möchten, brechen Sie doch einfach ab",
                                                                         True),
                                                 AddressOf NotBusy)

                    Dim i = 0
                    ' Runs up to 75 steps of 300 ms, about 22.5 seconds, and stops early once the
                    ' overlay's content is gone, as after a cancel.
                    Do While prog.BusyContent IsNot Nothing AndAlso i < 75
                        ' The division gives a fraction; for example step 30 sets 0.4.
                        prog.BusyContent.TotalProgress = i / 75
                        i += 1

                        Await Task.Delay(300)
                    Loop

                    ' Clears the overlay whether the loop ran out or was cancelled.
                    NotBusy()
            End Select

            If result IsNot Nothing Then MsgBox("The Result is " & result.ToString)
        End Sub

        ''' <summary>
        ''' Closing goes ahead only when the user picks the choice whose ID matches OK; any other
        ''' choice keeps the view open.
        ''' </summary>
        Public Overrides Async Function CanCloseAsync() As Task(Of Boolean)
            Return (Await WaitForInteraction(MessageboxInteractor.OkCancel("Wird geschlossen",
                                                                           "cow",
                                                                           WPFHelper.LoremIpsum(4000)))).ID = InteractionChoice.OK.ID
        End Function

        ''' <summary>
        ''' Feeder loop: attaches the enqueue handler, then keeps adding numbers to SourceList at a
        ''' random rate set by ItemFlow.
        ''' </summary>
        Private Async Sub StartEndless()
            AddHandler _SourceList.CollectionChanged, AddressOf OnSourceListChanged

            Do While _Running
                If ItemFlow > 0 Then
                    TriggerEnqueueAction()

                    ' Simplifies to half of ItemFlow; for example ItemFlow 4 gives 2.
                    Dim sleepy = ItemFlow * ItemFlow * (0.5 / ItemFlow) '1 second has an average of 0.5 * items

                    ' Mean gap in milliseconds, 2000 / ItemFlow; for example ItemFlow 4 gives 500.
                    Dim del As Double = 1000 / sleepy

                    ' Waits a random time between half and one and a half times the mean gap, for
                    ' example 250 to 750 ms for ItemFlow 4.
                    Await Task.Delay(Helpers.RandomNumber(CInt(del * 0.5), CInt(del * 1.5)))
                Else
                    Await Task.Delay(1000)
                End If
            Loop
        End Sub
    End Class
End Namespace
