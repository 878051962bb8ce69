' A week-by-week scrolling calendar control that turns scrolling, hovering and clicking into calls
' on a date selection handler and keeps the chosen dates in a DateRanges dependency property. Each
' scroll updates the visible date range at once, highlights nothing, and pushes the range into a
' throttled subject that reports it to the handler. Clicks and hovers read the DayWrapper or
' WeekWrapper from the sender's Tag and either call the handler or recompute hover highlighting
' over the visible weeks only. The control can also act as its own date information provider
' (passive mode), caching data that arrives through the messenger under a per-instance token.
Imports System.ComponentModel
Imports System.Reactive.Concurrency
Imports System.Reactive.Linq
Imports System.Reactive.Subjects
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports GalaSoft.MvvmLight.Messaging
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls.EndlessCalendar
Imports pelnevio.todoService.Common
Imports NLog

Partial Public Class EndlessCalendar
	Inherits WeekControlBase
	Implements IDateSelectionTarget
	Implements IDateInformationProvider

	Private Shared ReadOnly log As LogService = New LogService(LogManager.GetCurrentClassLogger())

	''' <summary>
	''' Read only once, when the visible-range subject is first created on the first scroll; later
	''' changes have no effect. Zero or a negative value turns throttling off.
	''' </summary>
	Public Shared ReadOnly VisibleRangeDelayProperty As DependencyProperty =
		DependencyProperty.Register("VisibleRangeDelay", GetType(Integer), GetType(EndlessCalendar),
		 New PropertyMetadata(500))
	Public Property VisibleRangeDelay As Integer
		Get
			Return GetValue(VisibleRangeDelayProperty)
		End Get
		Set(value As Integer)
			SetValue(VisibleRangeDelayProperty, value)
		End Set
	End Property

	Public ReadOnly Property Dates As IEnumerable(Of Date)
		Get
			Return Selections.GetDates()
		End Get
	End Property

	Public ReadOnly Property LowestDate As Date
		Get
			Return Weeks(0)(0).Day
		End Get
	End Property

	Public ReadOnly Property HighestDate As Date
		Get
			Return Weeks(-1)(6).Day
		End Get
	End Property

	''' <summary>
	''' Written by DefaultCalendarSelectionHandler.Visible after the throttle delay, so it lags
	''' behind the private _CurrentLowestVisibleDate field; a custom SelectionHandler leaves it
	''' unchanged.
	''' </summary>
	Public Shared ReadOnly LowestVisibleDateProperty As DependencyProperty =
		DependencyProperty.Register("LowestVisibleDate", GetType(Date), GetType(EndlessCalendar),
		New PropertyMetadata(Nothing))
	Public Property LowestVisibleDate As Date
		Get
			Return GetValue(LowestVisibleDateProperty)
		End Get
		Set(value As Date)
			SetValue(LowestVisibleDateProperty, value)
		End Set
	End Property

	Public Shared ReadOnly HighestVisibleDateProperty As DependencyProperty =
		DependencyProperty.Register("HighestVisibleDate", GetType(Date), GetType(EndlessCalendar),
		New PropertyMetadata(Nothing))
	Public Property HighestVisibleDate As Date
		Get
			Return GetValue(HighestVisibleDateProperty)
		End Get
		Set(value As Date)
			SetValue(HighestVisibleDateProperty, value)
		End Set
	End Property


	Public Shared ReadOnly DayGridStyleProperty As DependencyProperty =
		DependencyProperty.Register("DayGridStyle", GetType(Style), GetType(EndlessCalendar),
		New PropertyMetadata(Nothing))
	Public Property DayGridStyle() As Style
		Get
			Return GetValue(DayGridStyleProperty)
		End Get
		Set(value As Style)
			SetValue(DayGridStyleProperty, value)
		End Set
	End Property

	Public Shared ReadOnly DayTemplateProperty As DependencyProperty =
		DependencyProperty.Register("DayTemplate", GetType(DataTemplate), GetType(EndlessCalendar),
		New PropertyMetadata(Nothing))
	Public Property DayTemplate() As DataTemplate
		Get
			Return GetValue(DayTemplateProperty)
		End Get
		Set(value As DataTemplate)
			SetValue(DayTemplateProperty, value)
		End Set
	End Property

	''' <summary>
	''' When set, this replaces the lazily created DefaultCalendarSelectionHandler for every click
	''' and visible-range report.
	''' </summary>
	Public Shared ReadOnly SelectionHandlerProperty As DependencyProperty =
		DependencyProperty.Register("SelectionHandler", GetType(IDateSelectionHandler), GetType(EndlessCalendar),
		New PropertyMetadata(Nothing))
	Public Property SelectionHandler() As IDateSelectionHandler
		Get
			Return GetValue(SelectionHandlerProperty)
		End Get
		Set(value As IDateSelectionHandler)
			SetValue(SelectionHandlerProperty, value)
		End Set
	End Property


	Public Shared ReadOnly DataProviderProperty As DependencyProperty = DependencyProperty.Register(
		"DataProvider", GetType(IDateInformationProvider), GetType(EndlessCalendar),
		New PropertyMetadata(AddressOf DataProviderChanged))
	Public Property DataProvider() As IDateInformationProvider
		Get
			Return GetValue(DataProviderProperty)
		End Get
		Set(value As IDateInformationProvider)
			SetValue(DataProviderProperty, value)
		End Set
	End Property


	''' <summary>
	''' The provider's Register result, given this calendar's messenger token, decides the mode: if
	''' passive, the weeks query this calendar, which answers from messages sent under the token;
	''' otherwise they query the provider directly. A null new value changes nothing, and if Weeks
	''' is not built yet only the mode is stored.
	''' </summary>
	Private Shared Sub DataProviderChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Try
			Dim calendarControl = CType(d, EndlessCalendar)
			If e.NewValue IsNot Nothing Then
				Dim provider As IDateInformationProvider = CType(e.NewValue, IDateInformationProvider)
				calendarControl._IsInPassiveMode = provider.Register(calendarControl._MessengerToken)
				If calendarControl.Weeks IsNot Nothing Then
					If calendarControl.IsInPassiveMode Then
						calendarControl.Weeks.DateInformationProvider = calendarControl
					Else
						calendarControl.Weeks.DateInformationProvider = provider
					End If
				End If
			End If
		Catch ex As Exception
			log.Error(ex, "Error when Changing DateProvider", Nothing)
		End Try
	End Sub

	' state for passive date provider 

	Private _IsInPassiveMode As Boolean = False
	''' <summary>
	''' Rebuilt on every SetHighlighting call; stays Nothing until the first call.
	''' </summary>
	Private _HoverDates As List(Of Date)
	Private _MessengerToken As String

	Public ReadOnly Property IsInPassiveMode As Boolean
		Get
			Return _IsInPassiveMode
		End Get
	End Property

	''' <summary>
	''' The setter does not store the value; it highlights the visible days found in it, so the
	''' getter returns only that visible subset. For example, setting {1 Jan, 1 Mar} while only
	''' January is on screen leaves the getter returning {1 Jan}.
	''' </summary>
	Public Property HoverDates As IEnumerable(Of Date)
		Get
			Return _HoverDates
		End Get
		Set(value As IEnumerable(Of Date))
			If value Is Nothing Then
				SetHighlighting(Function(d)
									Return False
								End Function)
			Else
				SetHighlighting(Function(d)
									Return value.Contains(d)
								End Function)
			End If
			RaisePropertyChanged(NameOf(HoverDates))
		End Set
	End Property

	''' <summary>
	''' Only weeks between the current visible dates are touched, with indices clamped to 0 and
	''' Count - 1; days outside keep their previous highlight flag. The predicate runs twice per
	''' day, once for the flag and once for the list.
	''' </summary>
	Private Sub SetHighlighting(f As Func(Of Date, Boolean))
		_HoverDates = New List(Of Date)()
		Dim lIndex As Integer = Math.Max(Weeks.IndexOfDate(_CurrentLowestVisibleDate), 0)
		Dim hIndex As Integer = Math.Min(Weeks.IndexOfDate(_CurrentHighestVisibleDate), Weeks.Count - 1)
		For i As Integer = lIndex To hIndex
			For Each day As DayWrapper In Weeks(i)
				day.IsSelectionHighlighted = f(day.Day)

				If f(day.Day) Then
					_HoverDates.Add(day.Day)
				End If
			Next
		Next

		RaisePropertyChanged(NameOf(HoverDates))

	End Sub

	''' <summary>
	''' Updated immediately on every scroll, unlike the throttled dependency properties;
	''' SetHighlighting uses these to bound its scan.
	''' </summary>
	Private _CurrentLowestVisibleDate As Date
	Private _CurrentHighestVisibleDate As Date

	Public ReadOnly Property Today As Date
		Get
			Return DateTime.Now.Date
		End Get
	End Property

	Public Sub New()

		' A fresh GUID per instance, so this calendar receives only DateInformationMessages sent
		' under its own token.
		_MessengerToken = Guid.NewGuid().ToString()
		TodoServiceLocator.GetService(Of IMessenger)().Register(Of DateInformationMessage)(Me, _MessengerToken, AddressOf DateInformationRecieved, False)
		SetCurrentValue(SelectionsProperty, New DateRanges())

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.

	End Sub

	Private Sub OnRangesPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
		SelectionChanged()
	End Sub

	''' <summary>
	''' Scrolling a month ahead first, then back to the week before the 1st, leaves the earlier
	''' target near the top of the view. For 15 Mar the calls scroll to 15 Apr, then to 22 Feb.
	''' </summary>
	Public Sub JumpToDate(d As Date)
		DateListBox.ScrollIntoView(d.AddMonths(1))
		DateListBox.ScrollIntoView(New Date(d.Year, d.Month, 1).AddDays(-7))
	End Sub

	Private Sub DoGoToToday(sender As Object, e As RoutedEventArgs)
		Dim currentDate = Date.Now.Date
		JumpToDate(currentDate)
	End Sub

	''' <summary>
	''' The panel's offsets are read as item indices, so the first visible week is Items(offset) and
	''' the last is Items(offset + viewport). With offset 120 and viewport 6, the range runs from
	''' day 0 of week 120 to day 6 of week 126. Any exception, such as an index past the end, is
	''' swallowed and that scroll leaves the range unchanged.
	''' </summary>
	Private Sub ScrollChanged(sender As Object, e As ScrollChangedEventArgs)
		Try
			Dim vPanel As VirtualizingStackPanel = Functions.FindVisualChild(Of VirtualizingStackPanel)(DateListBox)

			If DateListBox.Items.Count > 0 AndAlso vPanel IsNot Nothing Then

				Dim firstIndex As Integer = If(vPanel.Orientation = Orientation.Horizontal, CInt(vPanel.HorizontalOffset), CInt(vPanel.VerticalOffset))
				Dim pageLength As Integer = If((vPanel.Orientation = Orientation.Horizontal), CInt(vPanel.ViewportWidth),
											   CInt(vPanel.ViewportHeight))


				_CurrentLowestVisibleDate = DirectCast(DateListBox.Items(firstIndex), WeekWrapper)(0).Day
				_CurrentHighestVisibleDate = DirectCast(DateListBox.Items(firstIndex + pageLength), WeekWrapper)(6).Day

				VisibleRangeObserver.OnNext(New Tuple(Of Date, Date)(_CurrentLowestVisibleDate, _CurrentHighestVisibleDate))

				RaisePropertyChanged("CacheSize")

				' Hover highlighting from before the scroll is cleared for the newly visible
				' weeks.
				SetHighlighting(Function(d)
									Return False
								End Function)
			End If

		Catch ex As Exception

		End Try

	End Sub


	Private _VisibleRangeObserver As Subject(Of Tuple(Of Date, Date))

	''' <summary>
	''' Created on first use. With a delay, Throttle passes on only the last range of a burst once
	''' scrolling has paused that many milliseconds, on the dispatcher so the handler runs on the UI
	''' thread. InteractionHandler is read inside each callback, so a later SelectionHandler change
	''' still applies.
	''' </summary>
	Private ReadOnly Property VisibleRangeObserver As Subject(Of Tuple(Of Date, Date))
		Get
			If _VisibleRangeObserver Is Nothing Then
				_VisibleRangeObserver = New Subject(Of Tuple(Of Date, Date))()
				If VisibleRangeDelay > 0 Then
					_VisibleRangeObserver.Throttle(TimeSpan.FromMilliseconds(VisibleRangeDelay), DispatcherScheduler.Current).Subscribe(Sub(t As Tuple(Of Date, Date))
																																	InteractionHandler.Visible(t.Item1, t.Item2)
																																End Sub)
				Else
					_VisibleRangeObserver.Subscribe(Sub(t As Tuple(Of Date, Date))
														InteractionHandler.Visible(t.Item1, t.Item2)
													End Sub)
				End If
			End If

			Return _VisibleRangeObserver
		End Get
	End Property

	''' <summary>
	''' Clears the per-day selection flags in Weeks, then notifies bindings of both Selections and
	''' the derived Dates.
	''' </summary>
	Private Sub SelectionChanged()
		Weeks.ResetSelection()
		RaisePropertyChanged(NameOf(Selections))
		RaisePropertyChanged(NameOf(Dates))
	End Sub

	Private _InteractionHandler As IDateSelectionHandler
	''' <summary>
	''' An explicit SelectionHandler wins; otherwise a default handler bound to the current
	''' Selections is created once and discarded by OnSelectionsChanged so the next one binds to the
	''' new DateRanges.
	''' </summary>
	Private ReadOnly Property InteractionHandler As IDateSelectionHandler
		Get
			If SelectionHandler IsNot Nothing Then
				Return SelectionHandler
			End If

			If _InteractionHandler Is Nothing Then
				_InteractionHandler = New DefaultCalendarSelectionHandler(Me)
			End If
			Return _InteractionHandler
		End Get
	End Property

	Private Sub DayClicked(sender As Object, e As MouseButtonEventArgs)
		Dim d = CType(CType(sender, FrameworkElement).Tag, DayWrapper)

		InteractionHandler.Selected(d.Day, New CalendarMouseInteraction(e, CalendarSelectionAreas.SingleDay) With {
			.Source = Me
		})
	End Sub

	''' <summary>
	''' Reports the week by its first day, which is Monday because MakeWeekList starts weeks on
	''' Monday.
	''' </summary>
	Private Sub WeekAreaClicked(sender As Object, e As MouseButtonEventArgs)
		Dim w = CType(CType(sender, FrameworkElement).Tag, WeekWrapper)

		InteractionHandler.Selected(w(0).Day, New CalendarMouseInteraction(e, CalendarSelectionAreas.Week) With {
			.Source = Me
		})

	End Sub

	''' <summary>
	''' The week's last day (Sunday) chooses the month: for the week of Mon 28 Apr to Sun 4 May, 1
	''' May is reported.
	''' </summary>
	Private Sub MonthAreaClicked(sender As Object, e As MouseButtonEventArgs)
		Dim d = CType(CType(sender, FrameworkElement).Tag, WeekWrapper)(6).Day
		InteractionHandler.Selected(New Date(d.Year, d.Month, 1),
								New CalendarMouseInteraction(e, CalendarSelectionAreas.Month) With {
									.Source = Me
								})
	End Sub

	Public Enum CalendarSelectionAreas
		SingleDay
		Week
		Month
	End Enum

	''' <summary>
	''' Carries what was clicked to the selection handler: the clicked area, the decoded mouse click
	''' and the calendar as the selection target.
	''' </summary>
	Public Class CalendarMouseInteraction
		Public Property Source As IDateSelectionTarget
		Public Property MouseState As MouseClick
		Public Property Area As CalendarSelectionAreas

		Public Sub New(e As MouseButtonEventArgs, area As CalendarSelectionAreas)
			MouseState = DeviceInteraction.GetMouseClick(e)
			Me.Area = area
		End Sub
	End Class

	Private Sub DayHovered(sender As Object, e As MouseEventArgs)
		Dim d = CType(CType(sender, FrameworkElement).Tag, DayWrapper)

		SetHighlighting(Function(d1)
							Return d1.Date = d.Day
						End Function)
	End Sub

	''' <summary>
	''' With Alt held the whole week is highlighted; otherwise Saturday and Sunday are left out.
	''' </summary>
	Private Sub WeekAreaHovered(sender As Object, e As MouseEventArgs)
		Dim w = CType(CType(sender, FrameworkElement).Tag, WeekWrapper)

		If Keyboard.Modifiers.HasFlag(ModifierKeys.Alt) Then
			SetHighlighting(Function(d)
								Return w.ContainsDate(d)
							End Function)
		Else
			SetHighlighting(Function(d)
								Return d.DayOfWeek <> DayOfWeek.Sunday AndAlso d.DayOfWeek <> DayOfWeek.Saturday AndAlso w.ContainsDate(d)
							End Function)
		End If
	End Sub

	Private Sub MonthAreaHovered(sender As Object, e As MouseEventArgs)
		' As with clicks, the week's Sunday decides which month is highlighted.
		Dim d = CType(CType(sender, FrameworkElement).Tag, WeekWrapper)(6).Day

		SetHighlighting(Function(d1)
							Return d1.Year = d.Year AndAlso d1.Month = d.Month
						End Function)
	End Sub

	Private Sub EndlessCalendar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		Dim currentDate = Date.Now.Date
		JumpToDate(currentDate)
	End Sub

	''' <summary>
	''' Each calendar sets its own DateRanges as the current value when constructed, so the
	''' metadata default is not shared between calendars. A default value does not raise OnSelectionsChanged.
	''' </summary>
	Public Shared ReadOnly SelectionsProperty As DependencyProperty = DependencyProperty.Register("Selections", GetType(DateRanges), GetType(EndlessCalendar),
																		   New PropertyMetadata(New DateRanges(), AddressOf OnSelectionsChanged))
	Public Property Selections As DateRanges Implements IDateSelectionTarget.Selections
		Get
			Return GetValue(SelectionsProperty)
		End Get
		Set(value As DateRanges)
			SetValue(SelectionsProperty, value)
		End Set
	End Property

	''' <summary>
	''' Moves the PropertyChanged subscription from the old DateRanges to the new one, and drops the
	''' default handler that held the old collection.
	''' </summary>
	Private Shared Sub OnSelectionsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim c = CType(d, EndlessCalendar)
		If e.OldValue IsNot Nothing Then
			RemoveHandler CType(e.OldValue, DateRanges).PropertyChanged, AddressOf c.OnRangesPropertyChanged
		End If

		If e.NewValue IsNot Nothing Then
			AddHandler CType(e.NewValue, DateRanges).PropertyChanged, AddressOf c.OnRangesPropertyChanged
		End If
		c._InteractionHandler = Nothing

	End Sub

	''' <summary>
	''' Can execute only while the selection contains at least one date.
	''' </summary>
	Private ReadOnly _ClearSelectionCommand As ICommand = New RelayCommand(AddressOf ClearSelectionExecute, AddressOf CanClearSelectionExecute)
	Public ReadOnly Property ClearSelectionCommand As ICommand
		Get
			Return _ClearSelectionCommand
		End Get
	End Property

	Private Sub ClearSelectionExecute()
		Selections.Clear()
		SelectionChanged()
	End Sub

	Private Function CanClearSelectionExecute() As Boolean
		Return Selections.GetDates().Count > 0
	End Function

	Private Sub ResetAllHighlighting(sender As Object, e As MouseEventArgs)
		SetHighlighting(Function(d)
							Return False
						End Function)
	End Sub

	''' <summary>
	''' Removing before adding keeps the handler from being attached twice when the list is rebuilt.
	''' The list is anchored on today, starts weeks on Monday and asks Selections for each day's
	''' selected state.
	''' </summary>
	Protected Overrides Function MakeWeekList() As WeekList
		If Selections IsNot Nothing Then
			RemoveHandler Selections.PropertyChanged, AddressOf OnRangesPropertyChanged
			AddHandler Selections.PropertyChanged, AddressOf OnRangesPropertyChanged
		End If

		Return New WeekList(DateTime.Now.Date, DayOfWeek.Monday) With {
			.IsSelected = AddressOf IsSelected
		}
	End Function

	Private Function IsSelected(d As Date) As Boolean
		If Selections Is Nothing Then
			Return False
		Else
			Return Selections.Contains(d)
		End If

	End Function


#Region "IDateInformationProvider"

	''' <summary>
	''' Data received from the messenger, keyed by date; filled only by DateInformationRecieved.
	''' </summary>
	Private ReadOnly _DateInfoCache As DictionaryBag(Of Date, Object) = New DictionaryBag(Of Date, Object)()

	''' <summary>
	''' One wrapper per date, kept so that RaiseValueChanged reaches whoever already holds that
	''' date's wrapper.
	''' </summary>
	Private ReadOnly _DateInfoValueCache As Dictionary(Of Date, AsyncValueWrapper) =
			New Dictionary(Of Date, AsyncValueWrapper)

	''' <summary>
	''' Stores the data first, so the wrapper's getter sees it when listeners re-read after the
	''' change notification; the wrapper is created here if no one has asked for that date yet.
	''' </summary>
	Private Sub DateInformationRecieved(obj As DateInformationMessage)
		_DateInfoCache.Add(obj.KeyDate, obj.Data)
		DirectCast(DateInfoAsync(obj.KeyDate), AsyncValueWrapper).RaiseValueChanged()
	End Sub

	Public Function Register(token As String) As Boolean Implements IDateInformationProvider.Register

		' Returning False means a provider that is itself an EndlessCalendar puts a calendar that
		' uses it in active mode.
		Return False
	End Function

	Public ReadOnly Property DateInfoAsync(d As Date) As IAsyncValue(Of Object) Implements IDateInformationProvider.DateInfoAsync
		Get
			If Not _DateInfoValueCache.ContainsKey(d) Then
				_DateInfoValueCache(d) = New AsyncValueWrapper(Function() GetDateInfo(d))
			End If

			Return _DateInfoValueCache(d)
		End Get
	End Property

	''' <summary>
	''' Returns Nothing until a message for that date has arrived.
	''' </summary>
	Private Function GetDateInfo(d As Date) As Object
		If _DateInfoCache.ContainsKey(d) Then
			Return _DateInfoCache(d)
		End If

		Return Nothing
	End Function

#End Region

End Class

''' <summary>
''' Fallback handler used when no SelectionHandler is set; it takes the calendar's Selections at
''' construction and mirrors reported visible ranges into the calendar's LowestVisibleDate and
''' HighestVisibleDate.
''' </summary>
Public Class DefaultCalendarSelectionHandler
	Inherits DefaultMouseSelector

	Private _CalendarControl As EndlessCalendar

	Public Sub New(calendarControl As EndlessCalendar)
		_CalendarControl = calendarControl
		Selections = _CalendarControl.Selections
	End Sub

	Public Overrides Sub Visible(lowestDate As Date, highestDate As Date)
		_CalendarControl.LowestVisibleDate = lowestDate
		_CalendarControl.HighestVisibleDate = highestDate
	End Sub
End Class
