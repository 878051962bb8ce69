' Loads and shows the stored history of a service object. ViewHistory queries the configured
' Cosmos DB collection for documents with the subject's ID and status 2. It wraps each result as a
' ViewHistoryItem and adds it to an observable list on the UI thread. That list is filled lazily
' on first read and refilled by the refresh command. Each item exposes its old JSON for editing,
' its change time and the user who stamped it. ViewServiceValueHelpers joins choice lists into
' separator-delimited text.
Imports System.Collections.ObjectModel
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports GalaSoft.MvvmLight.Threading
Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.Json
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.Syrenia
Imports Newtonsoft.Json.Linq

Namespace ViewModel
Partial Public Class ViewHistory
	Implements IRefreshable
	Public Property SelectedItem As ViewHistoryItem

	Private _DBConnection As CosmosDBAccessProvider

	Sub New(subject As ViewServiceObject)
		Me.Subject = subject
	End Sub

	Public ReadOnly Property Configuration As CustomerDB.Config
        Get
            Return TodoServiceLocator.GetService(Of CustomerDB.Config)()
        End Get
    End Property

	''' <summary>
	''' Created on first use with no cache, then reused for every later query.
	''' </summary>
	Public ReadOnly Property DBConnection As CosmosDBAccessProvider
		Get
			If _DBConnection Is Nothing Then
				_DBConnection = New CosmosDBAccessProvider(Configuration, DBAccess.NoCache.Singleton, Nothing)
			End If
			Return _DBConnection
		End Get
	End Property

	Private _OutdatedItems As ObservableCollection(Of ViewHistoryItem)

	''' <summary>
	''' The first read starts LoadData without awaiting it, so the getter returns an empty
	''' collection that fills as results arrive.
	''' </summary>
	Public ReadOnly Property OutdatedItems As ObservableCollection(Of ViewHistoryItem)
		Get
			If _OutdatedItems Is Nothing Then
				_OutdatedItems = New ObservableCollection(Of ViewHistoryItem)

				LoadData()

			End If

			Return _OutdatedItems
		End Get
	End Property

	''' <summary>
	''' Callback run once per query result, possibly off the UI thread, so the add is dispatched to
	''' the UI thread.
	''' </summary>
	Private Function OnResultRecieved(item As JObject) As Task
		Dim historyItem As New ViewHistoryItem(Subject, item)
		DispatcherHelper.CheckBeginInvokeOnUI(Sub() OutdatedItems.Add(historyItem))

		Return Task.CompletedTask
	End Function

	Private _RefreshCommand As New RelayCommand(Async Sub() Await RefreshAsync())

	Public ReadOnly Property RefreshCommand As RelayCommand
		Get
			Return _RefreshCommand
		End Get
	End Property

	Public Async Function LoadData() As Task
		Dim sqlString As String = $"SELECT * FROM c WHERE c._INF.DocumentID = ""{Subject.ID}"" AND c._INF.DocumentStatus=2"
		Await DBConnection.ExecuteSQLQueryAsync(Of JObject)(Configuration.CollectionName, New StringQuery(sqlString), AddressOf OnResultRecieved)
	End Function

	Public Async Function RefreshAsync(Optional options As Object = Nothing) As Task(Of Boolean) Implements IRefreshable.RefreshAsync
		' Creating the field first keeps the OutdatedItems getter from starting its own LoadData,
		' which would load every item twice.
		If _OutdatedItems Is Nothing Then _OutdatedItems = New ObservableCollection(Of ViewHistoryItem)
		OutdatedItems.Clear()

		Await LoadData()

		Return True
	End Function
End Class

Public Class ViewHistoryItem
	Inherits ObservableObject
	Implements IJsonEditable


	Public ReadOnly Property MetaInfo As MetaInformation
	Public Property Parent As ViewServiceObject


	Public Sub New(parent As ViewServiceObject, data As JObject)
		Me.Parent = parent
		Me.Data = data
		' The history JSON comes from the "_OLD" part of the stored document and the metadata from
		' "_INF".
		JsonSource = Data("_OLD").ToString
		_MetaInfo = Data("_INF").ToObject(Of MetaInformation)

	End Sub

	Public Property Data As JObject

	Public Property DataPart As JObject

	Public Property JsonSource As String Implements IJsonEditable.JsonSource

	Public Function SaveJson(newJSON As String) As Boolean Implements IJsonEditable.SaveJson
		' Saving goes through the parent subject rather than this history entry.
		Return Parent.SaveJson(newJSON)
	End Function

	Public ReadOnly Property ChangeDate As DateTime
		Get
			Return MetaInfo.Timestamp.JavaTimeStampToDateTime
		End Get
	End Property

	Private _TodoUser As UserShell

	Public ReadOnly Property TodoUser As UserShell
		Get
			If _TodoUser Is Nothing Then
				Try
					' Looks the stamp's user ID up in the known users. If nothing matches, First
					' throws and a shell with the ID as both names is cached instead.
					_TodoUser = WPFServiceLocator.AvailableEMails.First(Function(u) u.ID = Me.MetaInfo.Stamp.UserID)
				Catch ex As Exception
					_TodoUser = New UserShell(Me.MetaInfo.Stamp.UserID, Me.MetaInfo.Stamp.UserID, "")
				End Try
			End If
			Return _TodoUser
		End Get
	End Property

End Class

Public Class ViewServiceValueHelpers
	Public Shared Property ListSeparator As String = ","
	Public Shared Property PropertySeparator As String = "#"


	''' <summary>
	''' Null or empty input gives "". Null entries are skipped, and any exception becomes
	''' "#FormatError: " plus its message.
	''' </summary>
	Public Shared Function FormatChoiceList(choiceList As IEnumerable(Of DefinitionChoiceBase)) As String
		Try
			If (choiceList Is Nothing OrElse choiceList.Count = 0) Then
				Return ""
			End If

			Return String.Join(ListSeparator, choiceList.Where(Function(v) v IsNot Nothing).Select(Function(v) v.ChoiceText))
		Catch ex As Exception
			Return "#FormatError: " & ex.Message
		End Try

	End Function

	Public Shared Function FormatGenericList(Of T)(list As IEnumerable(Of T)) As String
		Try
			If (list Is Nothing OrElse list.Count = 0) Then
				Return ""
			End If

			' Null items become empty entries so positions are kept; for example [1, Nothing, 3]
			' gives "1,,3".
			Return String.Join(ListSeparator, list.Select(Function(v) If(v Is Nothing, "", If(v.ToString(), ""))))
		Catch ex As Exception
			Return "#FormatError: " & ex.Message
		End Try
	End Function

	Public Shared Function FormatWeightedChoiceList(choiceList As IEnumerable(Of ViewSingleWeightedChoice)) As String
		Dim list As New List(Of String)
		For Each item In choiceList
			' Entries with no weight or a weight value of "0" are dropped. A value "High" with
			' weight "Medium" becomes "High#Medium".
			If item.WeightChoice IsNot Nothing AndAlso item.WeightChoice.ChoiceValue <> "0" Then
				list.Add(item.ValueChoice.ChoiceText & PropertySeparator & item.WeightChoice.ChoiceText)
			End If
		Next

		Return String.Join(ListSeparator, list)
	End Function

End Class
End Namespace
