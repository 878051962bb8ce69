' A view model over an IntDateRange model, which maps integer values to date ranges, for calendar
' and timeline display and editing. Calendar clicks arrive through the Selected overloads. These
' build a DateRange from the click area and modifier keys, then either add it with SelectedValue
' or, with Shift, remove it. Afterwards they reload the affected day brushes and commit the
' source. DateInfoAsync caches one AsyncValue per day, which yields a brush in the color of the
' choice matching that day's value. Any model property change discards ViewSelections, so its
' ViewRange items are rebuilt on the next read.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Media
Imports GalaSoft.MvvmLight
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls
Imports pelnevio.Common.WPFControls.EndlessCalendar
Imports pelnevio.ServiceModel
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.CoreModel
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports pelnevio.todoService.WebClient.Communication

Partial Public Class ViewIntDateRange
    Inherits ConfirmableViewModelBase
    Implements ITimelineItem
    Implements IDateInformationProvider
    Implements IDateSelectionHandler(Of CalendarMouseInteraction)

    Private ReadOnly _Model As IntDateRange
    Private ReadOnly _Source As ViewServiceValueIntDateRange

    Public Sub New(model As IntDateRange, source As ViewServiceValueIntDateRange)
        MyBase.New(Nothing)

        _Model = model
        _Source = source

        AddHandler CType(_Model, ObservableObject).PropertyChanged, AddressOf HandleRangeChange
    End Sub

    Private Sub HandleRangeChange(sender As Object, e As PropertyChangedEventArgs)
        ' The cached list is dropped instead of patched, and the change notification makes
        ' bindings read the getter again, which rebuilds it from the current ranges.
        _ViewSelections = Nothing
        RaisePropertyChanged(Function() ViewSelections)
    End Sub

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return _Model.IsEmpty
        End Get
    End Property

    Private _ViewSelections As ObservableCollection(Of ViewRange)
    Public ReadOnly Property ViewSelections As ObservableCollection(Of ViewRange)
        Get
            ' Built lazily with one ViewRange per value/range pair in Selections.Ranges, so each
            ' item carries its choice for color and text.
            If _ViewSelections Is Nothing Then
                _ViewSelections = New ObservableCollection(Of ViewRange)(
                    Selections.Ranges.Select(Function(pair) New ViewRange(Definition.Choices, pair))
                )
            End If
            Return _ViewSelections
        End Get
    End Property

    Public ReadOnly Property Definition As DefinitionSingularDateRange
        Get
            Return _Source.Definition
        End Get
    End Property

    Public ReadOnly Property Selections As IntDateRange
        Get
            Return _Model
        End Get
    End Property

#Region "Selection Stuff"
    ''' <summary>
    ''' The value that clicks assign. Zero blocks every selection, and the default is 1.
    ''' </summary>
    Public Property SelectedValue As Integer = 1

#Region "IDateInformationProvider"
    ''' <summary>
    ''' The dictionary is keyed by the ticks of each day's midnight. For example, 10:30 and 18:00 on
    ''' the same day share one AsyncValue, so repeated requests reuse it.
    ''' </summary>
    Private ReadOnly _AsyncValues As New Dictionary(Of Long, AsyncValue)

    Public ReadOnly Property DateInfoAsync(d As Date) As IAsyncValue(Of Object) Implements IDateInformationProvider.DateInfoAsync
        Get
            Dim day = d.Date.Ticks
            If Not _AsyncValues.ContainsKey(day) Then
                _AsyncValues(day) = New AsyncValue(Function() _GetData(d.Date))
            End If

            Return _AsyncValues(day)
        End Get
    End Property

    ''' <summary>
    ''' The timeline span comes from the model's minimum and maximum dates. The setters discard
    ''' assigned values, and the same holds for EndDate.
    ''' </summary>
    Public Property BeginDate As Date Implements ITimelineItem.BeginDate
        Get
            Return _Model.MinDate
        End Get
        Set(value As Date)
        End Set
    End Property

    Public Property EndDate As Date Implements ITimelineItem.EndDate
        Get
            Return _Model.MaxDate
        End Get
        Set(value As Date)
        End Set
    End Property

    ''' <summary>
    ''' Days outside the selection get a transparent brush. Otherwise the day's integer value, for
    ''' example 2, is looked up as the choice "2", and its color string is converted through WPF's
    ''' ColorConverter. The result is wrapped with Task.FromResult because the work is synchronous.
    ''' </summary>
    Private Function _GetData(fromDate As Date) As Task(Of Object)
        Dim dayBrush As Brush = New SolidColorBrush() With {
            .Color = Colors.Transparent
        }

        If Selections.Contains(fromDate) Then
            Dim vm = Selections.GetData(fromDate)
            Dim choice = Definition.Choices.GetChoiceByValue(vm.ToString())
            Dim choiceColor = CType(System.Windows.Media.ColorConverter.ConvertFromString(choice.Color), Color)
            dayBrush = New SolidColorBrush() With {
                .Color = choiceColor
            }
        End If

        Return Task.FromResult(Of Object)(dayBrush)
    End Function

#End Region
#End Region

#Region "Methods"
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Equals returns False for every argument, including this instance itself, so Equals-based
        ' lookups such as Contains or IndexOf never find it.
        Return False
    End Function
#End Region

#Region "IDateSelectionHandler(Of CalendarMouseInteraction)"
    Public Function Selected(selectedDate As Date, token As CalendarMouseInteraction) As Boolean Implements IDateSelectionHandler(Of CalendarMouseInteraction).Selected
        ' A zero value cannot be stored. The user gets a toast asking for a value, and False tells
        ' the caller that nothing changed.
        If SelectedValue = 0 Then
            WPFServiceLocator.NotifyUser("Bitte Wert auswählen", "_ToastNotification")
            Return False
        End If

        ' The range starts at the clicked date. A single day ends the same day. A week ends 4 days
        ' later (5 days), or 6 days later with Ctrl. A month ends one month minus a day later, so
        ' 15 March gives 14 April. Any other area leaves EndDate unset.
        Dim dr As New DateRange() With {.BeginDate = selectedDate}
        Select Case token.Area
            Case CalendarSelectionAreas.SingleDay
                dr.EndDate = selectedDate
            Case CalendarSelectionAreas.Week
                If token.MouseState.Modifier.HasFlag(KeyboardModifiers.CtrlKey) Then
                    dr.EndDate = selectedDate.AddDays(6)
                Else
                    dr.EndDate = selectedDate.AddDays(4)
                End If
            Case CalendarSelectionAreas.Month
                dr.EndDate = selectedDate.AddMonths(1).AddDays(-1)
        End Select

        If token.MouseState.Modifier.HasFlag(KeyboardModifiers.ShiftKey) Then
            Selections.RemoveRange(dr)
        Else
            Selections.AddRange(dr, SelectedValue)
        End If

        ' BumpDataUpdate is not awaited, so the commit runs while the day brushes reload.
        BumpDataUpdate(dr)

        _Source.Commit()
        Return True
    End Function

    ''' <summary>
    ''' A selected range is set to SelectedValue as a clicked day is (Shift clears it instead).
    ''' </summary>
    Public Function Selected(dateRange As DateRange, token As CalendarMouseInteraction) As Boolean Implements IDateSelectionHandler(Of CalendarMouseInteraction).Selected
        If SelectedValue = 0 Then
            WPFServiceLocator.NotifyUser("Bitte Wert auswählen", "_ToastNotification")
            Return False
        End If

        ' Same flow as the single-date overload, but the range is used as given and a null token
        ' counts as no Shift.
        If token IsNot Nothing AndAlso token.MouseState.Modifier.HasFlag(KeyboardModifiers.ShiftKey) Then
            Selections.RemoveRange(dateRange)
        Else
            Selections.AddRange(dateRange, SelectedValue)
        End If

        BumpDataUpdate(dateRange)
        _Source.Commit()
        Return True
    End Function

    ''' <summary>
    ''' Declared Async Sub, so callers cannot await it. It reloads each day's AsyncValue in turn and
    ''' creates entries for days not requested yet.
    ''' </summary>
    Private Async Sub BumpDataUpdate(affectedRange As DateRange)
        For Each day As Date In affectedRange.GetDates()
            Await DirectCast(Me.DateInfoAsync(day), AsyncValue).LoadValueAsync()
        Next
    End Sub

    Public Function Selected(selectedDate As Date, token As Object) As Boolean Implements IDateSelectionHandler.Selected
        ' The untyped interface overloads forward through DirectCast, so a token of another type
        ' throws InvalidCastException.
        Return Me.Selected(selectedDate, DirectCast(token, CalendarMouseInteraction))
    End Function

    Public Function Selected(dateRange As DateRange, token As Object) As Boolean Implements IDateSelectionHandler.Selected
        Return Me.Selected(dateRange, DirectCast(token, CalendarMouseInteraction))
    End Function

    ''' <summary>
    ''' The visible range is ignored, and nothing is prefetched.
    ''' </summary>
    Public Sub Visible(lowestDate As Date, highestDate As Date) Implements IDateSelectionHandler.Visible
    End Sub

    Public Function Register(token As String) As Boolean Implements IDateInformationProvider.Register
        Return False
    End Function
#End Region

#Region "Inner Types"
    Public Class ViewRange
        Implements ITimelineItem

        Public Sub New(choices As DefinitionChoicesBase, range As KeyValuePair(Of Integer, DateRange))
            Choice = choices.GetChoiceByValue(range.Key.ToString())
            BeginDate = range.Value.BeginDate
            ' The end is pushed to 23:59:59 of the last day so a timeline bar covers that whole
            ' day. For example, a range ending 5 March becomes 5 March 23:59:59.
            EndDate = range.Value.EndDate.AddDays(1).AddSeconds(-1)
        End Sub


        Public Property BeginDate As Date Implements ITimelineItem.BeginDate
        Public Property EndDate As Date Implements ITimelineItem.EndDate

        Public ReadOnly Property InfoText As String
            Get
                ' Dates are compared without their time, because EndDate always carries 23:59:59.
                ' A single-day range therefore shows just one date.
                If BeginDate.Date = EndDate.Date Then
                    Return String.Format("{0}: {1}", BeginDate.ToShortDateString(), Choice.ChoiceText)
                End If
                Return String.Format("{0}-{1}: {2}", BeginDate.ToShortDateString(), EndDate.ToShortDateString(), Choice.ChoiceText)
            End Get
        End Property

        Public ReadOnly Property Brush As Brush
            Get
                ' A new brush at 70% opacity is created on every read.
                Return New SolidColorBrush() With {
                    .Color = ColorToMediaColorConverter.ConvertStringToColor(Choice.Color),
                    .Opacity = 0.7
                }
            End Get
        End Property

        Public Property Choice As DefinitionChoiceBase
    End Class
#End Region
End Class
