' Runs a set of named counters over a sequence of subjects and builds one accumulated result per
' counter. CountSubjectsAsync resets every counter and then, for each subject, awaits all
' counters' CountThisAsync together and raises Counted by one. When the sequence ends it calls
' PublishResult on each counter to raise change notifications. Each CounterEntry gets one value
' per subject from an async or a sync delegate. It skips that value if IgnoreValue says so, and
' otherwise folds it into Value with the accumulator, starting from the seed. A failed count is
' logged and reported as False, not thrown.
Imports System.Threading.Tasks

Public Class CounterBag(Of TSubject)
    Inherits CounterBagBase

    Public Class CounterEntry(Of TSingle, TAccumulated)
        Inherits CounterEntryBase(Of TSubject)

        Public Delegate Function CountDelegateAsync(subject As TSubject, entry As String) As Task(Of TSingle)
        Public Delegate Function CountDelegate(subject As TSubject, entry As String) As TSingle
        Public Delegate Function AccumulateDelegate(newValue As TSingle, oldValue As TAccumulated, totalCount As Long) As TAccumulated


        ''' <summary>
        ''' Both public constructors go through this one. The seed is called here and again on every
        ''' reset, so a seed that builds a new object gives each run its own starting value.
        ''' </summary>
        Private Sub New(entryName As String, accumulator As AccumulateDelegate, seed As Func(Of TAccumulated))
            Me.Name = entryName
            _Accumulator = accumulator
            _Seed = seed
            _Value = seed.Invoke()
        End Sub

        Public Sub New(name As String, counterAsync As CountDelegateAsync, accumulator As AccumulateDelegate, seed As Func(Of TAccumulated))
            Me.New(name, accumulator, seed)
            Me._CounterAsync = counterAsync
        End Sub

        Public Sub New(name As String, counter As CountDelegate, accumulator As AccumulateDelegate, seed As Func(Of TAccumulated))
            Me.New(name, accumulator, seed)
            Me._Counter = counter
        End Sub


        Private _CounterAsync As CountDelegateAsync
        Private _Counter As CountDelegate
        Private _Accumulator As AccumulateDelegate
        Private _Seed As Func(Of TAccumulated)

        Protected Overrides Sub _Reset()
            _Value = _Seed.Invoke()
        End Sub

        Private _Value As TAccumulated
        Public ReadOnly Property Value As TAccumulated
            Get
                Return _Value
            End Get
        End Property

        Public Overrides Function GetValue() As Object
            Return Value
        End Function

        Public Overrides Sub PublishResult()
            MyBase.PublishResult()
            RaisePropertyChanged(Function() Value)
        End Sub

        ''' <summary>
        ''' By default no value counts as empty, so nothing is skipped.
        ''' </summary>
        Public IgnoreValuePredicate As Predicate(Of TSingle) = Function(v As TSingle)
                                                                   Return False

                                                               End Function

        ''' <summary>
        ''' A value is skipped only when Options.IgnoreEmpty is on and the predicate agrees. Options
        ''' must be set before counting; otherwise this access throws, and CountThisAsync logs that
        ''' and returns False.
        ''' </summary>
        Public Function IgnoreValue(v As TSingle) As Boolean
            Return Options.IgnoreEmpty _
                    AndAlso IgnoreValuePredicate.Invoke(v)
        End Function

        Public Overrides Async Function CountThisAsync(subject As TSubject) As Task(Of Boolean)

            Try
                Dim newVal As TSingle

                ' Each public constructor sets exactly one of the two delegates, so the async path
                ' is taken only when an async counter was given.
                If Not _CounterAsync Is Nothing Then
                    newVal = Await _CounterAsync.Invoke(subject, Me.Name)
                Else
                    newVal = _Counter.Invoke(subject, Me.Name)
                End If

                If IgnoreValue(newVal) Then
                    _Ignored += 1
                Else
                    _Count += 1
                    ' Count is raised first, so the accumulator gets a total that includes this
                    ' value: the third accepted value is passed with totalCount 3. Ignored values
                    ' change neither Count nor Value.
                    _Value = _Accumulator.Invoke(newVal, _Value, _Count)
                End If

            Catch ex As Exception
                log.Warn(ex, $"Counting {Me.Name}")
                Return False
            End Try

            Return True
        End Function

    End Class

    Private Shared ReadOnly log As pelnevio.Common.Logging.LogService = New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())

    Public Sub New()

    End Sub

    Private _Counters As List(Of CounterEntryBase(Of TSubject))
    Public ReadOnly Property Counters As List(Of CounterEntryBase(Of TSubject))
        Get
            If _Counters Is Nothing Then
                _Counters = New List(Of CounterEntryBase(Of TSubject))
            End If

            Return _Counters
        End Get
    End Property

    Public Async Function CountSubjectsAsync(subjects As IEnumerable(Of TSubject), Optional numberOfSubjects As Long = -1) As Task(Of Long)
        ' The default of -1 is stored unchanged as MaxCount when the caller gives no total.
        [Set](Function() MaxCount, _MaxCount, numberOfSubjects)

        Counters.ForEach(Sub(c) c.Reset())
        [Set](Function() Counted, _Counted, 0)

        For Each subj As TSubject In subjects
            ' All counters work on the same subject at once, and the next subject starts only
            ' after all of them finish. Their True/False results are not checked here.
            Await Task.WhenAll((From Counter As CounterEntryBase(Of TSubject) In Counters Select Counter.CountThisAsync(subj)))
            [Set](Function() Counted, _Counted, _Counted + 1)
        Next

        Counters.ForEach(Sub(c) c.PublishResult())

        Return Counted
    End Function


End Class
