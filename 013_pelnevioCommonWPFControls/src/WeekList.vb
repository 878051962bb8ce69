' Presents a virtual list of calendar weeks covering nearly the whole Date range, without building
' them up front. The indexer creates a WeekWrapper for a week index on first access and caches it
' by that index. Index and date are related by counting 7-day steps from the aligned start date,
' and IndexOf and IndexOfDate run that mapping in reverse. Each new week receives the IsSelected
' delegate held at creation time and this list as its Parent. Cache growth is reported through
' PropertyChanged for CacheSize.
Imports System.ComponentModel
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities

Public Class WeekList
    Inherits CalendarInformationBase
    Implements IList
    Implements INotifyPropertyChanged

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    ''' <summary>
    ''' Number of weeks between the two aligned range boundaries, computed once in the constructor.
    ''' </summary>
    Private ReadOnly _Count As Integer = -1
    Private _StartDate As Date
    Private _EndDate As Date
    ''' <summary>
    ''' Weekday on which every week in this list begins; both boundaries are aligned to it.
    ''' </summary>
    Private ReadOnly _StartOfWeek As DayOfWeek

    ''' <summary>
    ''' angepasster Startage
    ''' </summary>
    ''' <param name="StartDate"></param>
    ''' <param name="StartOfWeek"></param>
    ''' <remarks></remarks>
    Sub New(ByVal StartDate As Date, ByVal StartOfWeek As DayOfWeek)
        log.Debug("Erstelle neue Weeklist")
        _StartOfWeek = StartOfWeek
        ' The boundaries are placed eight days inside the ends of the Date range before they are
        ' aligned to the week start.
        SetStartDate(Date.MinValue.AddDays(8))
        SetEndDate(Date.MaxValue.AddDays(-8))
        ' The day distance between the two week starts divided by 7 gives the week count; for
        ' example, boundaries 21 days apart give a Count of 3.
        _Count = (Math.Abs(Helpers.DaysBetween(_StartDate, _EndDate)) / 7)
    End Sub

    Private Sub SetStartDate(ByVal d As Date)
        _StartDate = d.StartOfWeek(_StartOfWeek)
    End Sub

    Private Sub SetEndDate(ByVal d As Date)
        _EndDate = d.StartOfWeek(_StartOfWeek)
    End Sub

#Region "IList Implementierung"
    Public Sub CopyTo(array As System.Array, index As Integer) Implements System.Collections.ICollection.CopyTo
        Throw New NotImplementedException
    End Sub

    Public ReadOnly Property Count As Integer Implements System.Collections.ICollection.Count
        Get
            Return _Count
        End Get
    End Property

    ''' <summary>
    ''' Number of weeks created so far; the indexer raises PropertyChanged for it each time it adds
    ''' a week.
    ''' </summary>
    Public ReadOnly Property CacheSize As Integer
        Get
            Return WeekCache.Count
        End Get
    End Property
    Public ReadOnly Property IsSynchronized As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public ReadOnly Property SyncRoot As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public Function Add(value As Object) As Integer Implements System.Collections.IList.Add
        Throw New NotImplementedException
    End Function

    Public Sub Clear() Implements System.Collections.IList.Clear
        Throw New NotImplementedException
    End Sub

    Public Function Contains(value As Object) As Boolean Implements System.Collections.IList.Contains
        Return True
    End Function

    Public Function IndexOfDate(value As Date) As Integer
        ' Divides the day distance from _StartDate by 7, and CInt rounds the quotient to the
        ' nearest whole number; for example, a date 14 days after the start gives index 2, and
        ' Math.Abs makes the sign of the distance irrelevant.
        Return Math.Abs(CInt(Helpers.DaysBetween(value, _StartDate) / 7))
    End Function

    Public Function IndexOf(value As Object) As Integer Implements System.Collections.IList.IndexOf
        Dim result As Integer = -1
        Try
            If TypeOf value Is WeekWrapper Then
                ' A WeekWrapper is located by the date of its first day. Any other value is passed
                ' to DaysBetween as is, and a value that cannot be used as a date ends in the
                ' catch, which returns -1.
                result = Math.Abs(CInt(Helpers.DaysBetween(DirectCast(value, WeekWrapper)(0).Day, _StartDate) / 7))
            Else
                result = Math.Abs(CInt(Helpers.DaysBetween(value, _StartDate) / 7))
            End If
        Catch ex As Exception
            Return -1
        End Try
        Return result
    End Function

    Public Sub Insert(index As Integer, value As Object) Implements System.Collections.IList.Insert
        Throw New NotImplementedException
    End Sub

    Public ReadOnly Property IsFixedSize As Boolean Implements System.Collections.IList.IsFixedSize
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean Implements System.Collections.IList.IsReadOnly
        Get
            Throw New NotImplementedException
        End Get
    End Property

    ''' <summary>
    ''' Die erzeugten WochenItems werden gecached
    ''' </summary>
    ''' <remarks></remarks>
    Private _WeekCache As IDictionary(Of Integer, WeekWrapper)

    ''' <summary>
    ''' Created on first use and keyed by week index, so only weeks that have been requested occupy
    ''' memory.
    ''' </summary>
    Private ReadOnly Property WeekCache As IDictionary(Of Integer, WeekWrapper)
        Get
            If _WeekCache Is Nothing Then
                log.Trace("Erstelle Cache neu")
                _WeekCache = New Dictionary(Of Integer, WeekWrapper)
            End If
            Return _WeekCache
        End Get
    End Property

    ''' <summary>
    ''' Neue Woche erstellen
    ''' </summary>
    ''' <param name="index">nummer der Woche, die erstellt werden soll</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MakeNewWeek(index As Integer) As WeekWrapper
        log.Trace("Erzeuge Woche {0}", Function() {index})
        ' Week i begins 7*i days after _StartDate; for example, index 3 begins 21 days later. The
        ' delegate is copied at this point, so setting IsSelected afterwards does not reach weeks
        ' already cached.
        Return New WeekWrapper(_StartDate.AddDays(7 * index)) With {.IsSelectedDelegate = IsSelected, .Parent = Me}
    End Function

    Default Public Property Item(index As Integer) As Object Implements System.Collections.IList.Item
        Get
            ' An index of -1 is read as the last week.
            If index = -1 Then index = _Count - 1
            ' There is no range check here; an index whose start date falls outside the Date range
            ' makes AddDays throw.
            If Not WeekCache.ContainsKey(index) Then
                WeekCache.Item(index) = MakeNewWeek(index)
                RaisePropertyChanged("CacheSize")
            End If
            Return WeekCache.Item(index)
        End Get
        Set(value As Object)
            Throw New NotImplementedException
        End Set
    End Property

    Public Sub Remove(value As Object) Implements System.Collections.IList.Remove
        Throw New NotImplementedException
    End Sub

    Public Sub RemoveAt(index As Integer) Implements System.Collections.IList.RemoveAt
        Throw New NotImplementedException
    End Sub

#End Region

#Region "WrapperSelection"
    ''' <summary>
    ''' Selection delegate handed to each week when it is created.
    ''' </summary>
    Private _IsSelected As DayWrapper.SelectionProvider

    Friend Property IsSelected As DayWrapper.SelectionProvider
        Get
            log.Trace("IsSelected wird angefragt {0}", Function() {_IsSelected.ToString})
            Return _IsSelected
        End Get
        Set(value As DayWrapper.SelectionProvider)
            log.Debug(NameOf(IsSelected) & " wird gesetzt")
            _IsSelected = value
        End Set
    End Property

    Public Sub ResetSelection()
        ' Only weeks already in the cache are reset; weeks created later start from a fresh
        ' WeekWrapper.
        Dim ar(WeekCache.Keys.Count - 1) As Integer ' damit der foreach nicht in die quere kommt wegen Änderungen in der Auflistung während ...
        WeekCache.Keys.CopyTo(ar, 0)
        For Each w In ar
            WeekCache(w).ResetSelection()
        Next
    End Sub
#End Region

#Region "Enumerators"
    Public Iterator Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Enumeration goes through the indexer, so every week it yields is created and kept in the
        ' cache.
        Dim c = _Count
        For i As Integer = 0 To c
            Yield Me(i)
        Next
    End Function

#End Region
End Class
