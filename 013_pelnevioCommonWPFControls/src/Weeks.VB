Imports System.Globalization
Imports System.ComponentModel
Imports pelnevio.Common.Utilities

Class DayWrapper
    Inherits CalendarInformationBase
    Implements INotifyPropertyChanged

    Public Delegate Function SelectionProvider(d As Date) As Boolean


    Public Property Day As Date
    Public ReadOnly Property DayBordering As Enumerations.Borderings
        Get
            If _DayBordering = Enumerations.Borderings.Undefined Then
                _DayBordering = CalendarBordering(Day)
            End If
            Return _DayBordering
        End Get
    End Property

    Public ReadOnly Property WeekEnd As Boolean
        Get
            Return Day.DayOfWeek = DayOfWeek.Saturday OrElse Day.DayOfWeek = DayOfWeek.Sunday
        End Get
    End Property

    Friend Property IsSelectedDelegate As SelectionProvider

    Public ReadOnly Property IsSelected As Boolean
        Get
            Return IsSelectedDelegate.Invoke(Day)
        End Get
    End Property

    Public ReadOnly Property IsToday As Boolean
        Get
            Return Date.Now.Date = Day.Date
        End Get
    End Property


    Public Sub ResetSelection()
        RaisePropertyChanged("IsSelected")
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    Private _DayBordering As Enumerations.Borderings = Enumerations.Borderings.Undefined
    Public Property IsSelectionHighlighted As Boolean
        Get
            Return _IsSelectionHighlighted
        End Get
        Set(value As Boolean)
            If value <> _IsSelectionHighlighted Then
                _IsSelectionHighlighted = value
                RaisePropertyChanged("IsSelectionHighlighted")
            End If
        End Set
    End Property

    Private _IsSelectionHighlighted As Boolean

    Private _DateInfoAsync As IAsyncValue(Of Object)


    Public ReadOnly Property DateInfoAsync As IAsyncValue(Of Object)
        Get
            If DateInformationProvider Is Nothing Then
                Return Nothing
            Else
                Return DateInformationProvider(Day)
            End If
        End Get
    End Property


End Class


Class WeekWrapper
    Inherits CalendarInformationBase
    Implements IEnumerable

    Private _StartDate As Date
    Private _EndDate As Date
    Public Sub New(StartDate As Date)
        _StartDate = StartDate.StartOfWeek(DayOfWeek.Monday)
        'Sonst Probleme im Business Monat
        If _StartDate < Date.MaxValue.AddDays(-7) Then
            _EndDate = _StartDate.AddDays(6)
        Else
            'Mindestwert erreicht Dezember 9999
            'Etwas zweifelhaft warum dies Wert überhaupt durchprogrammiert wurde !
        End If
    End Sub

    Friend Property IsSelectedDelegate As DayWrapper.SelectionProvider

    Default Public ReadOnly Property [WeekDay](i As Integer) As DayWrapper
        Get
            If Not _WeekDays.ContainsKey(i) Then
                _WeekDays(i) = New DayWrapper() With {.Day = _StartDate.AddDays(i), .IsSelectedDelegate = IsSelectedDelegate, .Parent = Me}
            End If
            Return _WeekDays(i)
        End Get

    End Property

    Public ReadOnly Property Day0 As DayWrapper
        Get
            Return Me.WeekDay(0)
        End Get
    End Property

    Public ReadOnly Property Day1 As DayWrapper
        Get
            Return Me.WeekDay(1)
        End Get
    End Property

    Public ReadOnly Property Day2 As DayWrapper
        Get
            Return Me.WeekDay(2)
        End Get
    End Property

    Public ReadOnly Property Day3 As DayWrapper
        Get
            Return Me.WeekDay(3)
        End Get
    End Property

    Public ReadOnly Property Day4 As DayWrapper
        Get
            Return Me.WeekDay(4)
        End Get
    End Property

    Public ReadOnly Property Day5 As DayWrapper
        Get
            Return Me.WeekDay(5)
        End Get
    End Property

    Public ReadOnly Property Day6 As DayWrapper
        Get
            Return Me.WeekDay(6)
        End Get
    End Property

    Public Property IsSelectionHighlighted As Boolean
        Get
            Return _IsSelectionHighlighted
        End Get
        Set(value As Boolean)
            _IsSelectionHighlighted = value
            For Each wd In _WeekDays.Values
                wd.IsSelectionHighlighted = value
            Next
        End Set
    End Property

    Private _IsSelectionHighlighted As Boolean

    Public ReadOnly Property OddMonth As Boolean
        Get
            Return _StartDate.Month Mod 2 = 0
        End Get
    End Property

    Public ReadOnly Property StartMonth As String
        Get
            If _StartDate.Day <= 7 Then
                Return Helpers.GetMonthName(_StartDate.Month, True)
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property WeekOfYear As Integer
        Get
            Return DateTimeFormatInfo.CurrentInfo.Calendar.GetWeekOfYear(_EndDate, CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)
        End Get
    End Property

    Public ReadOnly Property WeekPositionInMonth As Integer
        Get
            Dim d0 = Day0
            If d0.Day.Day = 1 Then
                Return -1
            Else
                Dim LastMonthDay = New Date(_StartDate.Year, _StartDate.Month, Date.DaysInMonth(_StartDate.Year, _StartDate.Month))
                For i = 0 To 5
                    If Me.WeekDay(i).Day.Date = LastMonthDay.Date Then Return 1
                Next
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property EndMonthVerbose As String
        Get
            Return Helpers.GetMonthName(_EndDate.Month, False) & " " & _EndDate.Year.ToString


        End Get
    End Property

    Public ReadOnly Property MonthSeparator As Boolean
        Get
            Return (_EndDate.Day <= 7)
        End Get
    End Property


    Public ReadOnly Property EndMonth As String
        Get
            Select Case _EndDate.Day
                Case 1 To 7
                    Return Helpers.GetMonthName(_EndDate.Month, True)
                Case 8 To 14
                    Return _EndDate.Year.ToString

                Case Else
                    Return ""
            End Select
        End Get
    End Property

    Public ReadOnly Property EndYear As Integer
        Get
            Return _EndDate.Year
        End Get
    End Property

    Public Sub ResetSelection()
        For Each DW In _WeekDays.Values
            DW.ResetSelection()
        Next
    End Sub

    Public Overrides Function ToString() As String
        Dim t As String = " - "
        For i = 0 To 6
            t &= Me.WeekDay(i).Day.ToString & " - "
        Next
        Return t
    End Function

    Private _WeekDays As Dictionary(Of Integer, DayWrapper) = New Dictionary(Of Integer, DayWrapper)

    Friend Function ContainsDate(d As Date) As Boolean
        For i = 0 To 6
            If Me.WeekDay(i).Day.Date = d.Date Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _WeekDays.Values.GetEnumerator()
    End Function

End Class
