' Collects the distinct values that documents of the given definitions hold at a property path,
' using one SQL query per definition run through CosmosDBAccessProvider. GetValueCollection
' returns a UI-bound collection at once and lets rows arrive later through RecieveValue. GetValues
' awaits the results instead and keeps them in a cache by definition and path. Each cached
' ValueList lets one caller load it while other callers poll until the load ends. Reset clears the
' cached lists of one definition, so the next GetValues reloads them.
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Threading.Tasks
Imports GalaSoft.MvvmLight.Threading
Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Syrenia
Public Class ValueCollectorService

	Public Class ValueCollection(Of T)
		Inherits ObservableCollection(Of T)

		Public Sub New()

		End Sub
		Public Sub New(ByVal collection As IEnumerable(Of T))
			MyBase.New(collection)
		End Sub

		Public Property SortComparer As IComparer(Of T)


		''' <summary>
		''' Called once per result row. Only values not yet in the list are added, and the check and
		''' the Add run through the UI dispatcher because the collection may be bound to the UI.
		''' </summary>
		Friend Function RecieveValue(ByVal value As ValueWrapper(Of T)) As Task
			DispatcherHelper.CheckBeginInvokeOnUI(Sub() InsertValue(value.v))
			Return Task.CompletedTask
		End Function

		''' <summary>
		''' With a comparer, the item goes after every element that compares less than or equal to
		''' it. Inserting 4 into [1,3,5] stops at index 2 and gives [1,3,4,5]. Without a comparer
		''' the item is appended.
		''' </summary>
		Private Sub InsertValue(ByVal item As T)
			If Contains(item) Then Return
			Dim index As Integer = Count
			If SortComparer IsNot Nothing Then
				index = 0
				While index < Count AndAlso SortComparer.Compare(Me(index), item) <= 0
					index += 1
				End While
			End If
			Insert(index, item)
		End Sub

	End Class
	Private _DB As CosmosDBAccessProvider
	Private _Collection As String

	Public Sub New(ByVal dB As CosmosDBAccessProvider, ByVal collection As String)
		_DB = dB
		_Collection = collection
	End Sub

	Public Class ValueWrapper(Of T)
		Public v As T
	End Class

	''' <summary>
	''' Keyed first by definition ID, then by the pathToProperty text exactly as it was passed in.
	''' </summary>
	Private _Cache As Dictionary(Of String, Dictionary(Of String, ValueListBase))
	Private ReadOnly Property Cache As Dictionary(Of String, Dictionary(Of String, ValueListBase))
		Get
			If _Cache Is Nothing Then _Cache = New Dictionary(Of String, Dictionary(Of String, ValueListBase))
			Return _Cache
		End Get
	End Property
	Private Shared _CallCount As Integer = 0

	Public Function GetValueCollection(Of T)(ByVal definitions As String, ByVal pathToProperty As String, Optional additionalValues As IEnumerable(Of T) = Nothing, Optional ByVal sortComparer As IComparer(Of T) = Nothing) As ValueCollection(Of T)
		Dim ret As ValueCollection(Of T)
		If additionalValues IsNot Nothing Then
			' Initial values are presorted so that InsertValue's ordered scan starts from a sorted
			' list.
			If sortComparer IsNot Nothing Then additionalValues = additionalValues.OrderBy(Function(x) x, sortComparer)
			ret = New ValueCollection(Of T)(additionalValues)
		Else
			ret = New ValueCollection(Of T)()
		End If
		ret.SortComparer = sortComparer

		Dim nodes As List(Of String) = pathToProperty.SplitAndTrim(",", False).ToList()

		Dim defs As IEnumerable(Of String) = definitions.SplitAndTrim(",", False)
		For Each def In defs
			Dim sql As String = BuildSQL(def, nodes)
			' The query task is not awaited, so the collection is returned while rows are still
			' arriving on the UI thread.
			_DB.ExecuteSQLQueryAsync(Of ValueWrapper(Of T))(_Collection, New StringQuery(sql), AddressOf ret.RecieveValue, Nothing, Nothing)
		Next
		Return ret
	End Function

	Public Sub Reset(ByVal definitionID As String)
		If Cache.ContainsKey(definitionID) Then
			For Each li In Cache(definitionID).Values
				li.Reset()
			Next
		End If
	End Sub

	Private Function ValueCache(Of T)(ByVal definition As String, ByVal pathToProperty As String) As ValueList(Of T)
		If Not Cache.ContainsKey(definition) Then Cache(definition) = New Dictionary(Of String, ValueListBase)
		If Not Cache(definition).ContainsKey(pathToProperty) Then Cache(definition)(pathToProperty) = New ValueList(Of T)
		Return Cache(definition)(pathToProperty)
	End Function

	Private MustInherit Class ValueListBase
		''' <summary>
		''' _Count is -1 while the list is unloaded and counts received rows once loading starts.
		''' _Locked is nonzero while a load is running.
		''' </summary>
		Private _Count As Int32 = -1
		Private _AwaitedItems As Int32 = 0
		Private _Locked As Int32 = 0
		Protected Sub Count()
			Interlocked.Increment(_Count)
		End Sub
		Public Sub Reset()
			Interlocked.Exchange(_Count, -1)
			_Reset()
		End Sub
		''' <summary>
		''' Called after a failed query. It returns the list to the unloaded state and unlocks it,
		''' so waiters stop polling and the next call loads again.
		''' </summary>
		Public Sub Abandon()
			_Reset()
			Interlocked.Exchange(_Locked, 0)
			Interlocked.Exchange(_Count, -1)
		End Sub
		Public MustOverride Sub _Reset()
		Public Function CanRecieveValues() As Boolean
			' The compare-exchange from -1 to 0 lets one caller claim the load. Later callers get
			' False and wait for that load instead.
			If Interlocked.CompareExchange(_Count, 0, -1) = -1 Then
				Interlocked.Exchange(_Locked, -1)
				Return True
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Polls every 20 ms until the rows delivered through AddFromDB reach targetCount, then
		''' clears _Locked to release waiters.
		''' </summary>
		Public Async Function AwaitCount(ByVal targetCount As Long) As Task
			While _Count <> targetCount
				Await Task.Delay(20)
			End While
			Interlocked.Exchange(_Locked, 0)
		End Function
		Public Async Function WaitForFinishAsync() As Task
			While _Locked
				Await Task.Delay(20)
			End While
		End Function

	End Class
	Private Class ValueList(Of T)
		Inherits ValueListBase
		Private _Values As New Concurrent.ConcurrentBag(Of T)
		Friend Function AddFromDB(ByVal item As ValueWrapper(Of T)) As Task
			_Values.Add(item.v)
			Count()
			Return Task.CompletedTask
		End Function
		Public Overrides Sub _Reset()
			_Values = New Concurrent.ConcurrentBag(Of T)
		End Sub
		Public ReadOnly Property Items As IEnumerable(Of T)
			Get
				Return _Values
			End Get
		End Property
	End Class

	Public Async Function GetValues(Of T)(ByVal definitions As String, ByVal pathToProperty As String) As Task(Of IEnumerable(Of T))
		_CallCount += 1

		Dim nodes As List(Of String) = pathToProperty.SplitAndTrim(",", False).ToList()

		Dim defs As IEnumerable(Of String) = definitions.SplitAndTrim(",", False)
		Dim ret As New HashSet(Of T)
		For Each def In defs
			Dim valueList As ValueList(Of T) = ValueCache(Of T)(def, pathToProperty)

			If valueList.CanRecieveValues Then
				Dim sql As String = BuildSQL(def, nodes)
				Try
					' The Int64 the query returns is the number of rows to wait for before Items
					' is read.
					Dim count As Int64 = Await _DB.ExecuteSQLQueryAsync(Of ValueWrapper(Of T))(_Collection, New StringQuery(sql), AddressOf ValueCache(Of T)(def, pathToProperty).AddFromDB, Nothing, Nothing)
					Await valueList.AwaitCount(count)
				Catch
					valueList.Abandon()
					Throw
				End Try
			Else
				Await valueList.WaitForFinishAsync()
			End If

			' Values from every definition are merged into one HashSet, so a value shared by
			' several definitions appears once.
			For Each v In valueList.Items
				ret.Add(v)
			Next

			valueList = Nothing


		Next
		Return ret

	End Function



	''' <summary>
	''' For definition X and path "Items,Name" this gives SELECT DISTINCT c1.Name._v as v FROM c0
	''' JOIN c1 IN c0._DAT.Items WHERE c0._INF.DefinitionID = "X" AND c0._INF.DocumentStatus=1. Each
	''' node before the last adds a JOIN over the previous alias. The last node is the selected
	''' value, and the alias v fills ValueWrapper.v.
	''' </summary>
	Private Shared Function BuildSQL(ByVal definition As String, nodes As List(Of String)) As String
		Dim definitionLiteral As String = definition.Replace("\", "\\").Replace("""", "\""")
		Dim conditions As String = $"WHERE c0._INF.DefinitionID = ""{definitionLiteral}"" AND c0._INF.DocumentStatus=1"
		Dim acceptedVal As String = nodes(nodes.Count - 1).Trim()

		Dim joins As String = ""
		For i As Integer = 0 To nodes.Count - 2
			Dim n = nodes(i).Trim()
			Dim tvar As String = JoinPath(i + 1)
			Dim path As String = JoinPath(i)
			joins &= $" JOIN {tvar} IN {path}.{n} "
		Next
		Dim fromClause = $"FROM c0 {joins}"

		Dim acceptedPath As String = JoinPath(nodes.Count - 1)
		Dim selectClause As String = $"SELECT DISTINCT {acceptedPath}.{acceptedVal}._v as v"

		Return $"{selectClause} {fromClause} {conditions}"

	End Function

	''' <summary>
	''' Alias c0 is the root document, whose data sits under _DAT. The join aliases c1, c2 and so on
	''' already point into that data.
	''' </summary>
	Private Shared Function JoinPath(ByVal i As Integer) As String
		Dim path As String = $"c{i}"
		If i = 0 Then path &= "._DAT"
		Return path
	End Function

End Class
