' Observable values that load lazily, either synchronously or asynchronously, track a load and
' edit state, and raise property-change notifications. The non-generic base holds the state, the
' loading entry points and the comparisons. The generic subclass stores a Result(Of T) and routes
' reads through AssertLoading, so the first access triggers a load. Its writes go through
' SetValue, which asks the overridable _SetValue hook before storing and moves the state to Loaded
' or Dirty. Asynchronous loads share one pending task until its continuation stores the result.
' The database subclass takes its value from the first result of an expression query.
Imports GalaSoft.MvvmLight
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Logging

Public MustInherit Class ObservableValueBase(Of T)
    Inherits ObservableValueBase
    Implements IComparable(Of T)

    Public Sub New(isAsync As Boolean, initialValue As T)
        MyBase.New(isAsync)
        ' The initial value is stored, but the state stays Unloaded, so the first read still
        ' triggers a load.
        _CurrentResult = Result(Of T).FromValue(initialValue)
    End Sub

    Public Sub New(isAsync As Boolean)
        MyBase.New(isAsync)
        _CurrentResult = Result(Of T).Empty

    End Sub

    Private Sub AssertLoading()
        If ValueState = ValueStates.Unloaded Then
            If IsAsync Then
                ' The load is started without awaiting, so the read that follows returns the
                ' current, possibly initial, result.
                GetValueInternalAsync()
            Else
                SetValue(_GetValue)
            End If
        End If

    End Sub
    Public NotOverridable Overrides ReadOnly Property FormattedValue As String
        Get
            AssertLoading()
            Return _GetFormattedValue(_CurrentResult)
        End Get
    End Property

    Public NotOverridable Overrides Property Value As Object
        Get
            AssertLoading()
            Return _CurrentResult.Value
        End Get
        Set(newValue As Object)
            ' Nothing becomes an empty result rather than the default of T.
            If newValue Is Nothing Then
                SetValue(Result(Of T).Empty)
            Else
                TrySetValue(newValue)

            End If
        End Set
    End Property

    Private Sub TrySetValue(newValue As Object)
        Try
            ' If the cast fails, the result becomes faulty, but the state is left as it was and no
            ' notification is raised.
            SetValue(Result(Of T).FromValue(CType(newValue, T)))
        Catch ex As Exception
            log.Error(ex, "while Trying to set Value")
            _CurrentResult = Result(Of T).Faulty(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the current value typed as T
    ''' </summary>
    ''' <returns></returns>
    Public Function GetValue() As T
        ' Unlike Value, this does not trigger a load, so it can return the initial or empty
        ' result.
        Return _CurrentResult.Value
    End Function

    Protected NotOverridable Overrides Sub Restore()
        ' Setting Unloaded first makes SetValue store the result even if _SetValue rejects it, and
        ' mark it Loaded rather than Dirty.
        SetState(ValueStates.Unloaded)
        SetValue(_GetValue)
    End Sub

    Protected Overridable Function _GetValue() As Result(Of T)
        Return _CurrentResult
    End Function

    Protected Overridable Function _GetValueAsync() As Task(Of Result(Of T))
        ' By default the synchronous getter runs on a task-pool thread.
        Return Task.Factory.StartNew(Of Result(Of T))(AddressOf _GetValue)
    End Function

    Protected Overridable Function _GetFormattedValue(value As Result(Of T)) As String

        If value.IsEmpty OrElse value.Value Is Nothing Then Return ""

        Return value.Value.ToString

    End Function

    ''' <summary>
    ''' Sets the Value internally
    ''' </summary>
    ''' <param name="newvalue"></param>
    ''' <returns>true if value is commit-able</returns>
    Protected Overridable Function _SetValue(ByRef newvalue As Result(Of T)) As Boolean
        Return True
    End Function

    Private Function SetValue(newValue As Result(Of T), Optional suppressDirty As Boolean = False) As Boolean

        ' In the Unloaded state the hook's veto is ignored, so a load always stores its result;
        ' the hook still runs and may replace the result through ByRef.
        If _SetValue(newValue) OrElse ValueState = ValueStates.Unloaded Then
            _CurrentResult = newValue

            ' Loading or Unloaded become Loaded; Loaded, Dirty or Faulty become Dirty unless
            ' suppressDirty is set. Setting Value on a loaded value therefore marks it Dirty.
            If ValueState = ValueStates.Loading Or ValueState = ValueStates.Unloaded Then
                SetState(ValueStates.Loaded)
            ElseIf Not suppressDirty Then
                SetState(ValueStates.Dirty)
            End If

            ' Notifications follow only if UpdateValues' condition holds, so a synchronous value
            ' becoming Loaded raises none.
            UpdateValues(False)
            Return True
        Else
            Return False
        End If

    End Function

    Public NotOverridable Overrides Function Commit() As Boolean
        Return SetValue(_CurrentResult)
    End Function


    ''' <summary>
    ''' Clears the Value (i.e. Sets the value to Empty)
    ''' </summary>
    Public NotOverridable Overrides Function Clear() As Boolean
        Return SetValue(Result(Of T).Empty)
    End Function

    Private Sub UpdateValues(force As Boolean)

        ' For a synchronous value in the Loaded or Faulty state, nothing is raised unless force is
        ' set.
        If force OrElse ValueState = ValueStates.Dirty OrElse IsAsync Then
            ' Hier kein reset von RaisePropertyChanging benötigt, weil sich die Reeinigkeit nicht ändert!
            RaisePropertyChanged(Function() Value)
            RaisePropertyChanged(Function() IsEmpty)
            RaisePropertyChanged(Function() FormattedValue)
            HandleValueUpdated()
        End If

    End Sub

    ''' <summary>
    ''' Holds the pending load, so callers arriving during a load share it; the continuation clears
    ''' it.
    ''' </summary>
    Private _GetValueTask As Task = Nothing

    Protected NotOverridable Overrides Function GetValueInternalAsync() As Task

        If _GetValueTask Is Nothing Then

            SetState(ValueStates.Loading)

            ' The stored task is the continuation, so awaiting it finishes only after the result
            ' is stored and the state updated.
            _GetValueTask = _GetValueAsync.ContinueWith(AddressOf OnAsyncGetterCompleted)
        End If

        Return _GetValueTask

    End Function

    Private Sub OnAsyncGetterCompleted(obj As Task(Of Result(Of T)))
        If obj.Status = TaskStatus.RanToCompletion Then
            ' If the value was set while loading and so is already Loaded, suppressDirty keeps the
            ' arriving result from marking it Dirty.
            SetValue(obj.Result, True)
        Else
            ' On a faulted or cancelled getter, the result is left unchanged and only the state
            ' becomes Faulty.
            SetState(ValueStates.Faulty)
        End If

        _GetValueTask = Nothing

    End Sub

    Private _CurrentResult As Result(Of T)

    ''' <summary>
    ''' Returns whether the Observed Value is considered to be empty
    ''' </summary>
    ''' <returns></returns>
    Protected NotOverridable Overrides Function GetIsEmpty() As Boolean
        Return _CurrentResult.IsEmpty
    End Function

    Public Overloads Function CompareTo(other As T) As Integer Implements IComparable(Of T).CompareTo
        Return TryCompareToValue(other)
    End Function

    Protected Overrides Function TryCompareToValue(observedValue As Object) As Integer
        Try
            If Not _CurrentResult Is Nothing Then
                ' Empty or faulted results sort before anything, returning -1 even when the other
                ' value is empty too.
                If _CurrentResult.IsEmpty OrElse Not _CurrentResult.Exception Is Nothing Then
                    Return -1
                End If
            End If

            ' Reading Value may trigger a load; a failing cast or comparison is logged and treated
            ' as equal (0).
            Return Helpers.DefaultCompare(CType(Value, T), CType(observedValue, T))

        Catch ex As Exception
            log.Warn(ex, "while comparing values")
            Return 0
        End Try
    End Function

    Public Overrides Function ToString() As String
        Return FormattedValue
    End Function

    Public NotOverridable Overrides Async Function GetValueAsync() As Task(Of Object)
        ' For asynchronous values this awaits the shared load; synchronous values load inline
        ' before the return.
        Await LoadAsync()
        Return GetValue()
    End Function

    Public NotOverridable Overrides Async Function GetFormattedValueAsync() As Task(Of String)
        Await LoadAsync()
        Return FormattedValue
    End Function

    Public Async Function RefreshAsync() As Task

        ' Unloaded makes SetValue treat the fetched result as a load, so it ends Loaded; this
        ' fetch does not use the shared _GetValueTask.
        SetState(ValueStates.Unloaded)

        Dim newState As Result(Of T)

        newState = Await _GetValueAsync

        SetValue(newState)
        ' Forcing raises notifications even for synchronous values, which SetValue alone would not
        ' do in the Loaded state.
        UpdateValues(True)

    End Function

End Class

Public MustInherit Class ObservableValueBase
    Inherits ObservableObject
    Implements IComparable, IComparable(Of ObservableValueBase)

    Protected MustOverride Function GetIsEmpty() As Boolean

    Public MustOverride ReadOnly Property FormattedValue As String

    Public MustOverride Property Value As Object

    Protected MustOverride Sub Restore()

    Protected MustOverride Function GetValueInternalAsync() As Task

    Public MustOverride Function GetValueAsync() As Task(Of Object)

    Public MustOverride Function GetFormattedValueAsync() As Task(Of String)

    Public MustOverride Function Commit() As Boolean

    Public MustOverride Function Clear() As Boolean

    Protected MustOverride Function TryCompareToValue(observedValue As Object) As Integer

    ''' <summary>
    ''' A single shared logger serves every instance of every subclass.
    ''' </summary>
    Protected Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    Public Event Dirty(sender As Object, e As EventArgs)

    Public Enum ValueModes As Integer
        Asynchronous = 0
        Synchronous = 1
    End Enum

    Public Enum ValueStates As Integer
        Unloaded = 0
        Loaded = 1
        Loading = 2
        Dirty = 3
        Faulty = 4
    End Enum

    Private _IsAsync As Boolean = False

    Public ReadOnly Property IsAsync As Boolean
        Get
            Return _IsAsync
        End Get
    End Property

    Private _ValueState As ValueStates = ValueStates.Unloaded

    Protected Sub New(isAsync As Boolean)
        _IsAsync = isAsync
    End Sub

    Public ReadOnly Property ValueState As ValueStates
        Get
            Return _ValueState
        End Get
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return GetIsEmpty()
        End Get
    End Property

    Public ReadOnly Property IsNumeric As Boolean
        Get
            Return _IsNumeric()
        End Get
    End Property

    Protected Overridable Function _IsNumeric() As Boolean
        Return False
    End Function

    Protected Sub SetState(newState As ValueStates)
        ' Set returns true only when the state actually changes. The Dirty event fires only on
        ' entering Dirty while HandleDirty returns false, and the default returns true.
        If MyBase.Set(Function() ValueState, _ValueState, newState) AndAlso newState = ValueStates.Dirty AndAlso Not HandleDirty() Then
            RaiseEvent Dirty(Me, New EventArgs)
        End If
    End Sub

    Protected Overridable Function HandleDirty() As Boolean
        Return True
    End Function

    Protected Overridable Sub HandleValueUpdated()

    End Sub

    Public Function TryLoadAsync() As Task
        ' Only exceptions thrown synchronously are caught; a returned task that faults later
        ' passes through unchanged.
        Try
            Return LoadAsync()
        Catch ex As Exception
            log.Warn(ex, "while trying to load")
            Return Task.CompletedTask
        End Try
    End Function

    Public Function LoadAsync() As Task
        If IsAsync Then
            ' Unloaded, Loading and Faulty all go through GetValueInternalAsync, which joins a
            ' pending load, so a Faulty value is retried.
            If Not (ValueState = ValueStates.Loaded Or ValueState = ValueStates.Dirty) Then
                Return GetValueInternalAsync()
            End If
        Else
            ' Synchronous values in the Loading or Faulty state are not reloaded here.
            If ValueState = ValueStates.Unloaded Then
                Restore()
            End If
        End If

        Return Task.CompletedTask
    End Function

    Public Function RestoreAsync() As Task
        ' Resetting to Unloaded makes LoadAsync reload in either mode.
        SetState(ValueStates.Unloaded)
        Return LoadAsync()
    End Function

    Public Function CompareToGeneric(obj As Object) As Integer Implements IComparable.CompareTo
        If obj Is Nothing Then
            ' Null sorts before this value.
            Return 1
        ElseIf TypeOf obj Is ObservableValueBase Then
            Return CompareTo(DirectCast(obj, ObservableValueBase))
        Else
            Return TryCompareToValue(obj)
        End If
    End Function

    Public Function CompareTo(other As ObservableValueBase) As Integer Implements IComparable(Of ObservableValueBase).CompareTo
        If other Is Nothing Then
            Return 1
        Else
            ' Reading other.Value may trigger that value's own load.
            Return TryCompareToValue(other.Value)
        End If
    End Function

    Public Overridable Function GetXElements() As IEnumerable(Of XElement)
        ' Reading Value and FormattedValue may trigger a load.
        Return {New XElement("Val", Value), New XElement("Txt", FormattedValue)}
    End Function

End Class

Public Class ScalarDatabaseValue(Of T)
    Inherits ObservableValueBase(Of T)

    Private _Database As DBAccess.CustomerDB

    Private _EXP As Syrenia.Expressions.RootExpression

    Public Sub New(database As DBAccess.CustomerDB, exp As Syrenia.Expressions.RootExpression)
        ' Always asynchronous, so values load through _GetValueAsync.
        MyBase.New(True)

        _Database = database
        _EXP = exp
    End Sub

    Protected Overrides Async Function _GetValueAsync() As Task(Of Result(Of T))

        Dim res = Await _Database.GetValueExpressionResults(Of T)(_EXP, "v")
        ' Only the first result is used; no results gives an empty result.
        If res.Any Then
            Return Result(Of T).FromValue(res.First)
        Else
            Return Result(Of T).Empty
        End If

    End Function

End Class
