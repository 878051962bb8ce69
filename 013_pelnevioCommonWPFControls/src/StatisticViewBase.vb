' View model base for statistics: a counter supplies data that subclasses turn into Rows with a
' running TotalCount, and each row's Percentage is its count over N. The generic subclass ties
' options to the counter: setting Options subscribes to the options' change event and builds a
' fresh counter through GetCounter, and each later change event rebuilds it. GetData clears Rows,
' resets the total and passes Counter.GetValue() to _SetData. Options, and with them a Counter,
' must be in place before GetData or N is used.
Imports pelnevio.todoService.Behaviors
Imports pelnevio.todoService.Common
Imports GalaSoft.MvvmLight.Command
Imports System.Collections.ObjectModel
Imports Enums.NET
Imports pelnevio.Common.Logging

Imports pelnevio.Common.Utilities
Imports GalaSoft.MvvmLight
Imports System.ComponentModel

Public MustInherit Class StatisticViewBase

    Inherits ConfirmableViewModelBase

    Sub New()
        ' Statistics have no descriptor; the base accepts Nothing.
        MyBase.New(Nothing)
    End Sub

    ''' <summary>
    ''' Stays Nothing until the generic subclass assigns options; it is replaced through Set so
    ''' bindings see each new counter.
    ''' </summary>
    Protected _Counter As CounterEntryBase
    ReadOnly Property Counter As CounterEntryBase
        Get
            Return _Counter
        End Get
    End Property

    Public MustOverride Sub _SetOptions(options As StatOptionsBase)

    Public Sub SetOptions(options As StatOptionsBase)
        _SetOptions(options)
    End Sub

    ''' <summary>
    ''' Read the latest data
    ''' </summary>
    Public MustOverride Sub [GetData]()


    Private _Rows As ObservableCollection(Of Row)
    ReadOnly Property Rows As ObservableCollection(Of Row)
        Get
            ' Created once on first read and afterwards only cleared and refilled, so views bound
            ' to the collection keep the same instance.
            If _Rows Is Nothing Then _Rows = New ObservableCollection(Of Row)()
            Return _Rows
        End Get
    End Property

    ''' <summary>
    ''' Total count of the data source used to calculate the percentage
    ''' of the total
    ''' </summary>
    Protected _TotalCount As Double

    ''' <summary>
    ''' Total count of the data source used to calculate the percentage
    ''' of the total
    ''' </summary>
    ReadOnly Property TotalCount As Double
        Get
            Return _TotalCount
        End Get
    End Property

    ''' <summary>
    ''' Calculate the sum of the statistics
    ''' </summary>
    Protected Overridable Function GetTotalCount() As Double
        ' Uses the counter's own count, not the summed TotalCount, so row percentages follow
        ' Counter.Count unless a subclass overrides this.
        Return Counter.Count
    End Function

    ''' <summary>
    ''' Recomputed on each read, so every row's Percentage calls GetTotalCount again.
    ''' </summary>
    ReadOnly Property N As Double
        Get
            Return GetTotalCount()
        End Get
    End Property

    Public Function GetSettings() As StatSettings
        Return _GetSettings()
    End Function

    Protected Overridable Function _GetSettings() As StatSettings
        Return New StatSettings
    End Function

    ''' <summary>
    ''' Individual stat row
    ''' </summary>
    Class Row
        Implements IComparable(Of Row)
        Implements IComparable

        Sub New(statistic As StatisticViewBase, val As Object, count As Double)
            _Value = val
            _Count = count
            _Statistic = statistic
        End Sub

        Sub New(statistic As StatisticViewBase, val As Object, count As Double, formatter As Func(Of Object, String))
            _Value = val
            _Count = count
            _Statistic = statistic
            _Formatter = formatter
        End Sub

        Private _Statistic As StatisticViewBase
        ReadOnly Property Statistic As StatisticViewBase
            Get
                Return _Statistic
            End Get
        End Property

        Private _Value As Object
        ReadOnly Property Value As Object
            Get
                Return _Value
            End Get
        End Property

        Private _Formatter As Func(Of Object, String)
        ''' <summary>
        ''' A formatter takes precedence. Without one the value's ToString is used, and a Nothing
        ''' value gives an empty string.
        ''' </summary>
        ReadOnly Property Text As String
            Get
                If _Formatter IsNot Nothing Then
                    Return _Formatter(Value)
                ElseIf Value IsNot Nothing Then
                    Return Value.ToString()
                Else
                    Return ""
                End If
            End Get
        End Property

        Private _Count As Double
        ReadOnly Property Count As Double
            Get
                Return _Count
            End Get

        End Property

        ReadOnly Property Percentage As Double
            Get
                ' Uses Double division. Counts 3 and 1 with N of 4 give 0.75 and 0.25; when N is 0
                ' the result is Infinity or NaN rather than an exception.
                Return Count / Statistic.N
            End Get
        End Property

        Public Function CompareTo(other As Row) As Integer Implements IComparable(Of Row).CompareTo
            If other Is Nothing Then Return 1
            Return Helpers.DefaultCompare(Value, other.Value)
        End Function

        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            If obj Is Nothing Then Return 1
            Dim other = TryCast(obj, Row)
            ' An object that is not a row compares as equal to this row.
            If other Is Nothing Then Return 0
            Return CompareTo(other)
        End Function

        Public Overrides Function ToString() As String

            Return Text
        End Function

    End Class
End Class


''' <summary>
''' Creates a viewmodel that supplies a statistic value from a series of observable tasks
''' </summary>
''' <typeparam name="TDataSource">Output type of the stat, or one of the System.Collections.Generic
''' collections for lists</typeparam>
Public MustInherit Class StatisticViewBase(Of TDataSource, TOptions As StatOptionsBase)

    Inherits StatisticViewBase

#Region "Private Members"

#End Region

    Protected Sub New()

    End Sub

    Protected MustOverride Sub _SetData(data As TDataSource)

    ''' <summary>
    ''' The total must be reset before _SetData because implementations add to it. Without the
    ''' reset, two refreshes of counts summing to 10 would report 20. Change notices are raised only
    ''' after the rows are filled.
    ''' </summary>
    Public Overrides Sub [GetData]()
        Rows.Clear()
        _TotalCount = 0
        _SetData(Counter.GetValue())
        RaisePropertyChanged(Function() TotalCount)
        RaisePropertyChanged(Function() Rows)
        RaisePropertyChanged(Function() N)
    End Sub

    Protected MustOverride Function GetCounter(options As TOptions) As CounterEntryBase

    Property Options As TOptions
        Get
            Return _Options
        End Get
        Set(value As TOptions)
            Dim previous = _Options
            ' ObservableObject.Set returns True only when the value differs, so assigning the
            ' current options again leaves handlers and counter untouched. Otherwise the old
            ' options are unhooked before the new ones are hooked, so only one options object
            ' drives rebuilds.
            If MyBase.Set(Function() Options, _Options, value) Then
                If previous IsNot Nothing Then RemoveHandler previous.OptionsChanged, AddressOf OnOptionsChanged
                AddHandler value.OptionsChanged, AddressOf OnOptionsChanged
                ' A new counter replaces the old one, but no data is read here; GetData must be
                ' called for Rows to reflect it.
                MyBase.Set(Function() Counter, _Counter, GetCounterNow(value))
            End If
        End Set
    End Property

    Public Overrides Sub _SetOptions(options As StatOptionsBase)
        Try
            ' A wrong options type makes DirectCast throw before anything changes. That, and any
            ' exception from the setter, is logged as a warning instead of propagating.
            Me.Options = DirectCast(options, TOptions)
        Catch ex As Exception
            log.Warn(ex, "Options could not be set", Nothing)
        End Try
    End Sub

#Region "Update Handling"

    Private _Options As TOptions
    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger())

    Protected Overridable Sub _OnOptionsChanged()

    End Sub

    Protected Sub OnOptionsChanged()
        ' Rebuilds the counter from the current options before the subclass hook runs, so
        ' _OnOptionsChanged sees the new counter.
        MyBase.Set(Function() Counter, _Counter, GetCounterNow(_Options))
        _OnOptionsChanged()
    End Sub

#End Region

    Private Function GetCounterNow(options As TOptions) As CounterEntryBase
        Dim res = GetCounter(options)
        ' Each installed counter carries the options it was built from.
        res.Options = options
        Return res
    End Function

End Class
