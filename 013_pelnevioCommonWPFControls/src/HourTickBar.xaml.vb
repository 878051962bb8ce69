' Lays out a schedule as a run of days, each clipped to a start and an end hour. Segments builds
' one SegmentWrapper per entry in Days on first read and caches it in _Segments. Changing Days or
' HourIntervals runs Reset, which drops the cache and raises change notices, so bound readers
' fetch Segments again and rebuild it. Changing StartHour or EndHour instead rewrites the hours of
' the existing segments in place through RaiseHourRangeChanged. Dependency properties carry the
' inputs, and INotifyPropertyChanged events cover the computed StartTime, EndTime and Segments.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Runtime.CompilerServices
Imports pelnevio.Common.Logging
Imports System.Windows.Markup
Imports pelnevio.Common.Interfaces
Imports pelnevio.Common.Definitions
Imports pelnevio.Common.Utilities
Imports System.Windows.Threading
Imports System.Windows

Public Class DayScheduleView

	Implements INotifyPropertyChanged

       Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

       Public Sub New()

           Me.InitializeComponent()

       End Sub

	''' <summary>
	''' Names are passed as string literals, so renaming StartTime, EndTime or Segments also
	''' requires changing the matching literals.
	''' </summary>
	Protected Sub RaisePropertyChanged(PropertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
	End Sub

       Public Shared ReadOnly ItemTemplateProperty As DependencyProperty =
           DependencyProperty.Register("ItemTemplate", GetType(DataTemplate), GetType(DayScheduleView), New PropertyMetadata(Nothing))
       Public Property ItemTemplate() As DataTemplate
           Get
               Return GetValue(ItemTemplateProperty)
           End Get
           Set(ByVal value As DataTemplate)
               SetValue(ItemTemplateProperty, value)
           End Set
       End Property


       Public ReadOnly Property StartTime As DateTime
           Get
               ' Only the hour carries meaning here, added to DateTime.MinValue. Hours of 24 or
               ' more roll into the next day, so an EndHour of 24 gives EndTime.Hour = 0, the case
               ' that RaiseHourRangeChanged handles specially.
               Return DateTime.MinValue.AddHours(StartHour)
           End Get
       End Property

       Public ReadOnly Property EndTime As DateTime
           Get
               Return DateTime.MinValue.AddHours(EndHour)
           End Get
       End Property

       Dim _Segments As List(Of SegmentWrapper)
       Public ReadOnly Property Segments() As IEnumerable(Of SegmentWrapper)
           Get
               ' The list is built on the first read after construction or after Reset, from the
               ' current Days, StartHour and EndHour. Index counts from 0 in the order of Days. A
               ' Days value of Nothing makes the loop throw.
               If _Segments Is Nothing Then
                   _Segments = New List(Of SegmentWrapper)

                   Dim i As Integer = 0
                   For Each d As DateTime In Days
                       ' d.Date drops any time of day in Days. An EndHour of 24 gives midnight at
                       ' the start of the following day.
                       Dim segment As New SegmentWrapper With {
                           .BeginDate = d.Date.AddHours(StartHour),
                           .EndDate = d.Date.AddHours(EndHour),
                           .Index = i
                       }

                       _Segments.Add(segment)
                       i += 1
                   Next

               End If

               Return _Segments
           End Get
       End Property

	Public Shared ReadOnly StartHourProperty As DependencyProperty =
		DependencyProperty.Register("StartHour", GetType(Integer), GetType(DayScheduleView), New PropertyMetadata(7, AddressOf HourRangeChanged))
	Public Property StartHour() As Integer
		Get
			Return GetValue(StartHourProperty)
		End Get
		Set(ByVal value As Integer)
			SetValue(StartHourProperty, value)
		End Set
	End Property

	Public Shared ReadOnly EndHourProperty As DependencyProperty =
		DependencyProperty.Register("EndHour", GetType(Integer), GetType(DayScheduleView), New PropertyMetadata(18, AddressOf HourRangeChanged))
	Public Property EndHour() As Integer
		Get
			Return GetValue(EndHourProperty)
		End Get
		Set(ByVal value As Integer)
			SetValue(EndHourProperty, value)
		End Set
	End Property

	''' <summary>
	''' Handles changes in Start or End Hour - updates range classes
	''' </summary>
	Private Shared Sub HourRangeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
		' The callback is shared across instances, so it casts to reach the specific view whose
		' hour changed.
		DirectCast(d, DayScheduleView).RaiseHourRangeChanged
	End Sub

       Private Sub RaiseHourRangeChanged()


           RaisePropertyChanged("StartTime")
           RaisePropertyChanged("EndTime")
           ' Reading Segments builds the cache if it is empty, so this also works before anything
           ' has bound to Segments. Each segment keeps its day and takes the new hours, raising
           ' BeginDate and EndDate changes.
           For Each s As SegmentWrapper In Segments

               s.BeginDate = s.BeginDate.Date.AddHours(StartTime.Hour)

               ' An EndHour of 24 wraps EndTime.Hour to 0. With a nonzero start, this counts as
               ' end of day, so start 7 and end 24 give 07:00 to the following midnight. When the
               ' start is also 0, the else branch makes EndDate equal to BeginDate.
               If EndTime.Hour = 0 AndAlso StartTime.Hour > 0 Then
                   s.EndDate = s.BeginDate.Date.AddHours(24)
               Else
                   s.EndDate = s.BeginDate.Date.AddHours(EndTime.Hour)
               End If
           Next

       End Sub

       Public Shared ReadOnly HourIntervalsProperty As DependencyProperty =
		DependencyProperty.Register("HourIntervals", GetType(Integer), GetType(DayScheduleView), New PropertyMetadata(4, AddressOf CriticalPropertyChanged))
	Public Property HourIntervals() As Integer
		Get
			Return GetValue(HourIntervalsProperty)
		End Get
		Set(ByVal value As Integer)
			SetValue(HourIntervalsProperty, value)
		End Set
	End Property

       Public Shared ReadOnly DaysProperty As DependencyProperty =
           DependencyProperty.Register("Days", GetType(IEnumerable(Of DateTime)), GetType(DayScheduleView), New PropertyMetadata(New Date() {#1/1/2016#, #2/1/2016#, #3/1/2016#}, AddressOf CriticalPropertyChanged))

       ''' <summary>
       ''' Handles changes in hour intervals or days - resets the segments
       ''' </summary>
       Private Shared Sub CriticalPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
           DirectCast(d, DayScheduleView).Reset
       End Sub

       Friend Sub Reset()

           log.Debug("Reseting DayView")

           ' Clearing the cache before raising the Segments change makes listeners rebuild from
           ' the current Days. The previous SegmentWrapper objects are replaced, not updated.
           _Segments = Nothing
           RaisePropertyChanged("Segments")
           RaisePropertyChanged("DayCount")

       End Sub

       Public Property Days() As IEnumerable(Of DateTime)
           Get
               Return GetValue(DaysProperty)
           End Get
           Set(ByVal value As IEnumerable(Of DateTime))
               SetValue(DaysProperty, value)
           End Set
       End Property

       Public Shared ReadOnly ItemsSourceProperty As DependencyProperty =
           DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(DayScheduleView), New PropertyMetadata(Nothing))

       Public Property ItemsSource As IEnumerable
           Get
               Return GetValue(ItemsSourceProperty)
           End Get
           Set(value As IEnumerable)
               SetValue(ItemsSourceProperty, value)
           End Set
       End Property

       Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class

   Public Class SegmentWrapper

       Implements INotifyPropertyChanged
	''' <summary>
	''' The delegate type takes a target date and returns timeline objects for it.
	''' </summary>
	Public Delegate Function GetTimeLineObjectsDelegate(TargetDate As DateTime) As IEnumerable(Of IHierarchicalTimeLineObject)

	Protected Sub RaisePropertyChanged(PropertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
	End Sub

       Private _Index As Int32
       ''' <summary>
       ''' Index raises no change notification. It is set once when Segments builds the list.
       ''' </summary>
       Public Property Index As Int32
           Get
               Return _Index
           End Get
           Set(value As Int32)
               _Index = value
           End Set
       End Property

       Private _BeginDate As DateTime
       Public Property BeginDate As DateTime
           Get
               Return _BeginDate
           End Get
           Set(value As DateTime)
               _BeginDate = value
			' The notice is raised on every assignment, even when the value has not changed.
			RaisePropertyChanged("BeginDate")

		End Set
       End Property

       Private _EndDate As DateTime
       Public Property EndDate As DateTime
           Get
               Return _EndDate
           End Get
           Set(value As DateTime)
               _EndDate = value
			RaisePropertyChanged("EndDate")
		End Set
       End Property

       Private _Items As List(Of IHierarchicalTimeLineObject)
       Public ReadOnly Property Items As IEnumerable
           Get
               Return _Items
           End Get
       End Property

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
