''' <summary>
''' Caches values by key in a dictionary of entries, each holding its value through a weak reference
''' and also a strong one during an initial keep period. NewItem gives every entry 45 seconds of
''' strong hold and one minute of lifetime. A timer started in the constructor calls CheckPolicies
''' every three seconds, which drops the strong reference once the keep time has passed so the
''' garbage collector may reclaim the value. Reading an expired or collected entry calls ItemLoader
''' to rebuild it with fresh times, and any failure surfaces as CacheMissException. WeakDictionary
''' exposes this as an IDictionary, and WeakList as an IList whose keys are the positions 0 to
''' Count-1.
''' </summary>
Public MustInherit Class WeakCollectionBase(Of TKey, TValue)
    Implements IDisposable

    ''' <summary>
    ''' Rebuilds the value for a key when Item finds its entry expired or collected; if left
    ''' Nothing, every such read ends in CacheMissException.
    ''' </summary>
    Public Delegate Function ItemLoaderDelegate(key As TKey) As TValue
    Public Property ItemLoader As ItemLoaderDelegate = Nothing

    ''' <summary>
    ''' Created lazily; the backing field is only read and written here, so callers never see
    ''' Nothing.
    ''' </summary>
    Friend ReadOnly Property WeakDictionary As Dictionary(Of TKey, WeakCacheContent(Of TValue))
        Get
            If _WeakDictionary Is Nothing Then _WeakDictionary = New Dictionary(Of TKey, WeakCacheContent(Of TValue))
            Return _WeakDictionary
        End Get
    End Property
    Private _WeakDictionary As IDictionary(Of TKey, WeakCacheContent(Of TValue))

    ''' <summary>
    ''' Strong-hold period NewItem gives each new entry; nothing shown changes it from 45 seconds.
    ''' </summary>
    Private _KeepForAtLeast As TimeSpan = New TimeSpan(0, 0, 45)
    Public ReadOnly Property KeepForAtLeast As TimeSpan
        Get
            Return _KeepForAtLeast
        End Get
    End Property
    ''' <summary>
    ''' Lifetime NewItem gives each new entry; reads more than one minute after creation report the
    ''' entry expired.
    ''' </summary>
    Private _VaildForMaximum As TimeSpan = New TimeSpan(0, 1, 0)
    Public ReadOnly Property VaildForMaximum As TimeSpan
        Get
            Return _VaildForMaximum
        End Get
    End Property

    ''' <summary>
    ''' One cache slot: the value is reachable through the weak reference, and also through
    ''' _HardReference while ReferenceType is Hard, which keeps the garbage collector from
    ''' reclaiming it.
    ''' </summary>
    Friend Protected Class WeakCacheContent(Of T)

        Private _WeakReference As WeakReference
        Private _HardReference As T
        Friend Property ValidUntil As Date = Date.MaxValue
        Friend Property KeepUntil As Date = Date.MinValue
        Friend Property LastReferenced As Date

        Private _ReferenceType As ReferenceTypes = ReferenceTypes.None
        Public Property ReferenceType As ReferenceTypes
            Get
                Return _ReferenceType
            End Get
            Set(value As ReferenceTypes)
                ' Only a real change acts. Switching to Hard copies the weak target into the
                ' strong field and throws GarbageCollected if the value is already gone; switching
                ' to anything else releases the strong reference.
                If Not _ReferenceType = value Then
                    _ReferenceType = value
                    If value = ReferenceTypes.Hard Then
                        If (_WeakReference.IsAlive) Then
                            _HardReference = _WeakReference.Target
                        Else
                            Throw New ItemExpiredException(ItemExpiredException.Reasons.GarbageCollected)
                        End If
                    Else
                        _HardReference = Nothing
                    End If
                End If
            End Set
        End Property

        Friend Sub CheckPolicy()
            ' KeepUntil decides the mode: once it is past, the entry goes Weak; while it is ahead,
            ' the entry goes Hard. Example: created at t, KeepUntil is t+45s, so the entry stays
            ' Hard until the first check after t+45s.
            If Not (ReferenceType = ReferenceTypes.Weak) AndAlso (KeepUntil < Date.Now) Then
                ReferenceType = ReferenceTypes.Weak
            ElseIf Not (ReferenceType = ReferenceTypes.Hard) AndAlso (KeepUntil > Date.Now) Then
                ReferenceType = ReferenceTypes.Hard
            End If
        End Sub

        Public Sub New(target As T, DoNotRemoveBefore As Date, ExpiresAt As Date)
            _WeakReference = New WeakReference(target)
            KeepUntil = DoNotRemoveBefore
            ValidUntil = ExpiresAt
            ' From NewItem, KeepUntil is 45 seconds ahead, so this first check makes the entry
            ' Hard and the fresh value survives collections until the keep time ends.
            CheckPolicy()
        End Sub

        Friend ReadOnly Property Valid As Boolean
            Get
                Return (ValidUntil >= Date.Now) _
                    AndAlso _WeakReference IsNot Nothing _
                    AndAlso _WeakReference.IsAlive

            End Get
        End Property

        ''' <summary>
        ''' Non-throwing read used by Item. Expiry is checked before liveness, so an expired entry
        ''' reports ValidTimeExpired even if its value is alive. GetContent is only assigned on
        ''' Success.
        ''' </summary>
        Friend Function TryGetContent(ByRef GetContent As T) As GetContentResults
            If (ValidUntil < Date.Now) Then
                Return GetContentResults.ValidTimeExpired
            End If
            If (_WeakReference Is Nothing) Then Throw New ArgumentException("the reference is missing")
            If (Not _WeakReference.IsAlive) Then Return GetContentResults.GarbageCollected
            If (Not _WeakReference.Target Is Nothing) Then
                GetContent = CType(_WeakReference.Target, T)
            Else
                GetContent = CType(Nothing, T)
            End If
            Return GetContentResults.Success
        End Function

        Friend Property Content As T
            Get
                ' Throwing counterpart of TryGetContent with the same order of checks, so
                ' GetKeyOf, Contains, Values and the enumerators throw ItemExpiredException when
                ' they reach an expired or collected entry.
                If (ValidUntil < Date.Now) Then Throw New ItemExpiredException(ItemExpiredException.Reasons.ValidTimeExpired)
                If (_WeakReference Is Nothing) Then Throw New ArgumentException("the reference is missing")
                If (Not _WeakReference.IsAlive) Then Throw New ItemExpiredException(ItemExpiredException.Reasons.GarbageCollected)
                Return _WeakReference.Target
            End Get
            Set(value As T)
                ' The target is replaced; ValidUntil and KeepUntil stay as they
                ' were.
                _WeakReference.Target = value
                ' Keeps the strong copy in step with the new target, so a Hard entry does not pin
                ' the replaced value.
                If _ReferenceType = ReferenceTypes.Hard Then _HardReference = value
            End Set
        End Property

        <Serializable()>
        Public Class ItemExpiredException
            Inherits Exception

            Private _Reason As Reasons = Reasons.NoReason

            Public Sub New(reason As Reasons)
                _Reason = reason
            End Sub
            Enum Reasons
                NoReason
                ValidTimeExpired
                GarbageCollected
            End Enum
            Public ReadOnly Property Reason As Reasons
                Get
                    Return _Reason
                End Get
            End Property

            ''' <summary>
            ''' The text comes from the reason alone, because the constructor passes no message to
            ''' the base exception.
            ''' </summary>
            Public Overrides ReadOnly Property Message As String
                Get
                    Select Case Me.Reason
                        Case Reasons.ValidTimeExpired
                            Return "the item lifetime has expired"
                        Case Reasons.GarbageCollected
                            Return "the item has been garbage collected"
                        Case Else
                            Return "unknown expire reason"
                    End Select
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Item reloads on either failure value and picks its error text by whether the result was
        ''' GarbageCollected.
        ''' </summary>
        Enum GetContentResults
            Success
            ValidTimeExpired
            GarbageCollected
        End Enum

        ''' <summary>
        ''' None is the value before the first CheckPolicy switches the entry to Hard or Weak.
        ''' </summary>
        Public Enum ReferenceTypes

            None
            Hard
            Weak
        End Enum

    End Class

    ''' <summary>
    ''' Adds, inserts and reloads all go through here, so replacing an entry restarts both its keep
    ''' and lifetime clocks.
    ''' </summary>
    Friend Function NewItem(o As TValue) As WeakCacheContent(Of TValue)
        Return New WeakCacheContent(Of TValue)(o, Date.Now.Add(KeepForAtLeast), Date.Now.Add(VaildForMaximum))
    End Function

    Protected Overloads ReadOnly Property Count As Integer
        Get
            Return WeakDictionary.Count
        End Get
    End Property

    <Serializable()>
    Public Class CacheMissException
        Inherits Exception

        Public Sub New(message As String, InnerException As Exception)
            MyBase.New(message, InnerException)
        End Sub

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

    End Class
    ''' <summary>
    ''' Replaces the entry with a freshly loaded one. Any loader exception, including the call on a
    ''' missing ItemLoader, is handed back rather than thrown, so Item can wrap it.
    ''' </summary>
    Private Function TryReloadItem(key As TKey, ByRef CaughtException As Exception) As Boolean
        Try
            WeakDictionary(key) = NewItem(ItemLoader.Invoke(key))
            Return True
        Catch ex As Exception
            CaughtException = ex
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Every failure leaves as CacheMissException. Misses and failed reloads throw one inside the
    ''' Try, and the outer Catch wraps that too, so the specific exception sits in InnerException.
    ''' </summary>
    Protected Overloads ReadOnly Property Item(key As TKey) As TValue
        Get
            'generate key, check for key
            'is item in cache?
            'is cache item still valid?
            'is content still alive?
            'note: yes material might remain in valid cache for minutes
            'after the content is requested or after it expires
            Try
                ' A key that was never added is not loaded; only existing entries that expired or
                ' were collected get a reload.
                If Not WeakDictionary.ContainsKey(key) Then Throw New CacheMissException($"key {key.ToString} not found in cache dictionary")
                Dim Result As TValue
                Dim ContentResult = WeakDictionary(key).TryGetContent(Result)
                Select Case ContentResult
                    Case WeakCacheContent(Of TValue).GetContentResults.Success
                        Return Result
                    Case Else
                        Dim CaughtException As Exception = Nothing
                        If TryReloadItem(key, CaughtException) Then
                            ' The reloaded entry has fresh times and a strong reference, so this
                            ' read returns the loaded value.
                            Return WeakDictionary(key).Content
                        Else
                            Throw New CacheMissException(If(ContentResult = WeakCacheContent(Of TValue).GetContentResults.GarbageCollected, "error while trying to reload value for key (item was collected)", "error while trying to reload value for key (item was invalid)"), CaughtException)
                        End If
                End Select
            Catch e As Exception
                Throw New CacheMissException("general exception in Item()", e)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Linear scan comparing each entry's Content with item. It returns the first matching key, or
    ''' Nothing when none matches, which is the default of TKey, such as 0 for Integer keys.
    ''' </summary>
    Protected Function GetKeyOf(item As TValue) As TKey
        For Each i In WeakDictionary
            If i.Value.Content.Equals(item) Then Return i.Key
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Unlike the value overloads, the key overloads throw KeyNotFoundException for an unknown key.
    ''' </summary>
    Friend Sub SetExpireTime(key As TKey, ExpireTime As Date)
        If WeakDictionary.ContainsKey(key) Then
            WeakDictionary.Item(key).ValidUntil = ExpireTime
        Else
            Throw New KeyNotFoundException("the key was not in WeakDictionary")
        End If
    End Sub
    ''' <summary>
    ''' The entry under the found key is checked again because a failed search yields the default
    ''' key, such as 0, which may exist and hold another value.
    ''' </summary>
    Friend Function SetExpireTime(item As TValue, ExpireTime As Date) As Boolean
        Dim key = GetKeyOf(item)
        If key IsNot Nothing AndAlso WeakDictionary.ContainsKey(key) AndAlso WeakDictionary(key).Content.Equals(item) Then
            WeakDictionary.Item(key).ValidUntil = ExpireTime
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Date.MinValue signals that no entry holds item.
    ''' </summary>
    Friend Function GetExpireTime(item As TValue) As Date
        Dim key = GetKeyOf(item)
        If key IsNot Nothing AndAlso WeakDictionary.ContainsKey(key) AndAlso WeakDictionary(key).Content.Equals(item) Then
            Return WeakDictionary.Item(key).ValidUntil
        Else
            Return Date.MinValue
        End If
    End Function
    Friend Function GetExpireTime(key As TKey) As Date
        If WeakDictionary.ContainsKey(key) Then
            Return WeakDictionary.Item(key).ValidUntil
        Else
            Throw New KeyNotFoundException("the key was not in WeakDictionary")
        End If
    End Function

    Public Sub New()
        ' Each collection instance starts its own timer here, which runs policy checks until
        ' Dispose.
        Scheduler.Start()
    End Sub

    Private _bCheckingPolicies As Boolean
    ''' <summary>
    ''' handles garbage collection entry, if lifetime of content proceeds KeepUntil.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CheckPolicies()
        ' Guards against overlapping passes when a tick arrives while the previous pass is still
        ' running; the later call returns at once instead of waiting.
        If _bCheckingPolicies Then Exit Sub
        _bCheckingPolicies = True
        Try
            For Each Item As WeakCacheContent(Of TValue) In WeakDictionary.Values
                Item.CheckPolicy()
            Next
        Finally
            _bCheckingPolicies = False
        End Try
    End Sub
    Private _Scheduler As System.Timers.Timer
    Private ReadOnly Property Scheduler As System.Timers.Timer
        Get
            If _Scheduler Is Nothing Then
                ' The interval is 3000 ms. AutoReset keeps its default, so Elapsed repeats.
                _Scheduler = New System.Timers.Timer(3000)
                AddHandler _Scheduler.Elapsed, AddressOf SchedulerElapsedHandler
            End If
            Return _Scheduler
        End Get
    End Property
    ''' <summary>
    ''' System.Timers.Timer raises this on a thread-pool thread, so policy checks run alongside
    ''' reads made on other threads.
    ''' </summary>
    Private Sub SchedulerElapsedHandler(sender As Object, e As System.Timers.ElapsedEventArgs)
        CheckPolicies()
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Stopping and unhooking the timer before disposing it keeps further CheckPolicies passes
        ' from starting.
        If Not Me.disposedValue Then
            If disposing Then
                _Scheduler.Stop()
                RemoveHandler _Scheduler.Elapsed, AddressOf SchedulerElapsedHandler
                _Scheduler.Dispose()
                _Scheduler = Nothing
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class

Public Class WeakDictionary(Of TKey, TValue)
    Inherits WeakCollectionBase(Of TKey, TValue)
    Implements IDictionary(Of TKey, TValue)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Shadows ReadOnly Property Count As Integer Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Count
        Get
            Return MyBase.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).IsReadOnly
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Reads use the base reload logic. Writes replace the whole entry, restarting its keep and
    ''' lifetime clocks.
    ''' </summary>
    Default Public Shadows Property Item(key As TKey) As TValue Implements IDictionary(Of TKey, TValue).Item
        Get
            Return MyBase.Item(key)
        End Get
        Set(value As TValue)
            WeakDictionary(key) = NewItem(value)
        End Set
    End Property

    ''' <summary>
    ''' This is the live key collection, which also holds keys of expired or collected entries that
    ''' have not been reloaded.
    ''' </summary>
    Public ReadOnly Property Keys As ICollection(Of TKey) Implements IDictionary(Of TKey, TValue).Keys
        Get
            Return WeakDictionary.Keys
        End Get
    End Property

    Public ReadOnly Property Values As ICollection(Of TValue) Implements IDictionary(Of TKey, TValue).Values
        Get
            ' Builds a new list through Content, so a single expired or collected entry makes the
            ' whole call throw ItemExpiredException.
            Return WeakDictionary.Values.Select(Function(wc As WeakCacheContent(Of TValue)) wc.Content).ToList()
        End Get
    End Property

    Public Sub Add(item As KeyValuePair(Of TKey, TValue)) Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Add
        ' Overwrites an existing key instead of rejecting it.
        WeakDictionary(item.Key) = NewItem(item.Value)
    End Sub

    Public Sub Add(key As TKey, value As TValue) Implements IDictionary(Of TKey, TValue).Add
        WeakDictionary(key) = NewItem(value)
    End Sub

    Public Sub Clear() Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Clear
        WeakDictionary.Clear()
    End Sub

    Public Sub CopyTo(array() As KeyValuePair(Of TKey, TValue), arrayIndex As Integer) Implements ICollection(Of KeyValuePair(Of TKey, TValue)).CopyTo
        ' Copies in enumeration order; the array needs room for Count items from arrayIndex on.
        For Each Entry In Me
            array(arrayIndex) = Entry
            arrayIndex += 1
        Next
    End Sub

    ''' <summary>
    ''' Compares the stored value as well as the key, so a matching key with a different value gives
    ''' False.
    ''' </summary>
    Public Function Contains(item As KeyValuePair(Of TKey, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Contains
        If WeakDictionary.ContainsKey(item.Key) Then
            Return WeakDictionary(item.Key).Content.Equals(item.Value)
        Else
            Return False
        End If
    End Function

    Public Function ContainsKey(key As TKey) As Boolean Implements IDictionary(Of TKey, TValue).ContainsKey
        Return WeakDictionary.ContainsKey(key)
    End Function

    Public Function Remove(item As KeyValuePair(Of TKey, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Remove
        ' Removes by key alone, so item.Value is not checked.
        Return Remove(item.Key)
    End Function

    Public Function Remove(key As TKey) As Boolean Implements IDictionary(Of TKey, TValue).Remove
        Return WeakDictionary.Remove(key)
    End Function

    ''' <summary>
    ''' Any failure from Item, including a miss or a failed reload, becomes False.
    ''' </summary>
    Public Function TryGetValue(key As TKey, ByRef value As TValue) As Boolean Implements IDictionary(Of TKey, TValue).TryGetValue
        Try
            value = Item(key)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    ''' <summary>
    ''' Each pair reads Content directly, without the reload that Item performs.
    ''' </summary>
    Public Shadows Iterator Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of TKey, TValue)) Implements IEnumerable(Of KeyValuePair(Of TKey, TValue)).GetEnumerator
        For Each Entry In WeakDictionary
            Yield New KeyValuePair(Of TKey, TValue)(Entry.Key, Entry.Value.Content)
        Next
    End Function

End Class

''' <summary>
''' Positions are dictionary keys; Add, Insert and RemoveAt keep them contiguous from 0 to Count-1
''' by moving entries between keys.
''' </summary>
Public Class WeakList(Of T)
    Inherits WeakCollectionBase(Of Integer, T)
    Implements IList(Of T)

    ''' <summary>
    ''' Writes replace the target of the existing entry and keep its times, so an index that does
    ''' not exist throws KeyNotFoundException.
    ''' </summary>
    Default Public Property Item2(index As Integer) As T Implements IList(Of T).Item
        Get
            Return MyBase.Item(index)
        End Get
        Set(value As T)
            WeakDictionary(index).Content = value
        End Set
    End Property

    Public ReadOnly Property Count As Integer Implements ICollection(Of T).Count
        Get
            Return WeakDictionary.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of T).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Sub Add(item As T) Implements ICollection(Of T).Add
        ' Count is the next free position because the keys run from 0 without gaps.
        WeakDictionary.Add(WeakDictionary.Count, NewItem(item))
    End Sub

    Public Sub Clear() Implements ICollection(Of T).Clear
        WeakDictionary.Clear()
    End Sub

    Public Sub CopyTo(array() As T, arrayIndex As Integer) Implements ICollection(Of T).CopyTo
        For index = 0 To WeakDictionary.Count - 1
            ' Reads through Item, so expired or collected entries are reloaded while copying.
            array(arrayIndex + index) = Item(index)
        Next
    End Sub

    Public Sub Insert(index As Integer, item As T) Implements IList(Of T).Insert
        ' Shifts entries up from the end so none is overwritten before it is copied, and the moved
        ' entries keep their times. Example: with Count 3, Insert(1, x) moves 2 to 3 and 1 to 2,
        ' then stores x at 1. An index equal to Count just appends.
        For i = WeakDictionary.Count - 1 To index Step -1
            WeakDictionary(i + 1) = WeakDictionary(i)
        Next
        WeakDictionary(index) = NewItem(item)
    End Sub

    Public Sub RemoveAt(index As Integer) Implements IList(Of T).RemoveAt
        ' Shifts entries down over the removed position, then drops the last key, now a duplicate.
        ' Example: with Count 4, RemoveAt(1) moves 2 to 1 and 3 to 2, then removes key 3.
        For i = index To WeakDictionary.Count - 2
            WeakDictionary(i) = WeakDictionary(i + 1)
        Next
        WeakDictionary.Remove(WeakDictionary.Count - 1)
    End Sub

    Public Function Contains(item As T) As Boolean Implements ICollection(Of T).Contains
        Return (IndexOf(item) >= 0)
    End Function

    Public Function IndexOf(item As T) As Integer Implements IList(Of T).IndexOf
        Dim index = GetKeyOf(item)
        ' GetKeyOf gives 0 when nothing matches, so the entry at 0 is compared again before 0 is
        ' returned.
        If WeakDictionary.ContainsKey(index) AndAlso WeakDictionary(index).Content.Equals(item) Then Return index
        Return -1
    End Function

    Public Function Remove(it As T) As Boolean Implements ICollection(Of T).Remove
        Dim index = IndexOf(it)
        If index >= 0 Then
            RemoveAt(index)
            Return True
        Else
            Return False
        End If
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Shadows Iterator Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        ' Unlike WeakDictionary's enumerator, this reads through Item, so expired or collected
        ' entries are reloaded during enumeration.
        For index = 0 To WeakDictionary.Count - 1
            Yield Item(index)
        Next
    End Function
End Class
