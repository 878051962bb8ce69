Imports System.Threading
Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.Utilities
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.Threading
Imports Newtonsoft.Json

''' <summary>
''' Provides Core Functionality and Diagnostic Features for all Loaders
''' </summary>
Public Class DocumentLoaderBase
    Inherits ObservableObject

    Protected _Provider As CosmosDBAccessProvider
    Protected _Collection As String

    ''' <summary>
    ''' This is shared by every loader and read as a percentage from 0 to 100.
    ''' </summary>
    Public Shared SimulatedCacheMisses As Integer
    Public Event DoneLoading(sender As Object, arg As EventArgs)

    Public Sub New(provider As CosmosDBAccessProvider, collection As String)
        _Provider = provider
        _Collection = collection
    End Sub

    ''' <summary>
    ''' holds the number of Items awaited to be recieved (-1 holds for Indeterminate)
    ''' </summary>
    Dim _AwaitedItems As Long = -1
    ''' <summary>
    ''' holds the number of Items that the models has successfully recieved
    ''' </summary>
    Dim _RecievedItems As Long = 0
    ''' <summary>
    ''' holds the number of Items that the loader recieved, but failed to handle
    ''' </summary>
    Dim _FailedItems As Long = 0

    ''' <summary>
    ''' used to log the times of loadstate transitions
    ''' </summary>
    Private _StatusTimes As Dictionary(Of ContentLoadingStates, DateTime) = New Dictionary(Of ContentLoadingStates, Date)



    Public ReadOnly Property AwaitedItems As Long
        Get
            Return _AwaitedItems
        End Get
    End Property
    Public ReadOnly Property RecievedItems As Long
        Get
            Return _RecievedItems
        End Get
    End Property
    Public ReadOnly Property FailedItems As Long
        Get
            Return _FailedItems
        End Get
    End Property

    Protected Sub SetAwaitedItems(newValue As Long)
        ' -1 marks an unknown total, and any other value clears IsIndeterminate.
        [Set](Function() AwaitedItems, _AwaitedItems, newValue)
        If newValue = -1 Then
            [Set](Function() IsIndeterminate, _IsIndeterminate, True)
        Else
            [Set](Function() IsIndeterminate, _IsIndeterminate, False)
        End If

        ' When the state becomes Ready, SetLoadState already raises the notifications, so
        ' they are raised here only in the other case.
        If Not AssertLoadState() Then RaisePropertiesChanged()
    End Sub
    Protected Sub Reset()
        SetAwaitedItems(-1)
        [Set](Function() RecievedItems, _RecievedItems, 0)
        [Set](Function() FailedItems, _FailedItems, 0)
    End Sub

    ''' <summary>
    ''' increments the _FailedItems Counter
    ''' </summary>
    Protected Sub CountFailed()
        ' Failed items are not part of the completion check in AssertLoadState.
        Interlocked.Increment(_FailedItems)
    End Sub

    ''' <summary>
    ''' signals that items have been COMPLETELY recieved AND handled
    ''' </summary>
    ''' <param name="value"></param>
    Protected Sub Count(value As Long)
        ' This adds a whole batch, not one item. For example, reports of 50 and 30 give 80.
        _RecievedItems += value
        If Not AssertLoadState() Then RaisePropertiesChanged()
    End Sub

    ''' <summary>
    ''' Checks whether the recieved count equals awaited count, or awaited count is not set; if so load State Changes and event is fired
    ''' </summary>
    Private Function AssertLoadState() As Boolean
        ' The check needs exact equality. A received count that passes the awaited count never
        ' reaches Ready, and while the total is still -1 a count starting at 0 does not
        ' match.
        If (_AwaitedItems = _RecievedItems) Then
            SetLoadState(ContentLoadingStates.Ready)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' returns the Timespan passed since the Model last set the LoadState to the state given.
    ''' </summary>
    ''' <param name="loadState"></param>
    ''' <returns></returns>
    Public Function TimeSinceLast(loadState As ContentLoadingStates) As TimeSpan
        ' A state that was never set also gives Zero, which looks the same as a state set just
        ' now.
        If Not _StatusTimes.ContainsKey(loadState) Then Return TimeSpan.Zero
        Return Date.Now.Subtract(_StatusTimes(loadState))
    End Function

    Friend Sub SetLoadState(value As ContentLoadingStates)
        ' The time is recorded before the change. DoneLoading fires on the calling thread,
        ' while property notifications are queued to the UI thread.
        _StatusTimes(value) = Date.Now
        _LoadState = value
        RaisePropertiesChanged()
        If value = ContentLoadingStates.Ready Then RaiseEvent DoneLoading(Me, Nothing)
    End Sub

    Dim _IsIndeterminate As Boolean = True
    Public ReadOnly Property IsIndeterminate As Boolean
        Get
            Return _IsIndeterminate
        End Get
    End Property


    Dim _LoadState As ContentLoadingStates = ContentLoadingStates.Refreshing
    Public ReadOnly Property LoadState As ContentLoadingStates
        Get
            Return _LoadState
        End Get
    End Property

    Private Sub RaisePropertiesChanged()
        ' DispatcherHelper.Initialize must have run on the UI thread first. Off the UI thread
        ' the notifications run later than the state change.
        DispatcherHelper.CheckBeginInvokeOnUI(
            Sub()
                RaisePropertyChanged("LoadState")
                RaisePropertyChanged("IsIndeterminate")
                RaisePropertyChanged("AwaitedItems")
                RaisePropertyChanged("RecievedItems")
                RaisePropertyChanged("FailedItems")
            End Sub
        )
    End Sub

    ''' <summary>
    ''' the Model holding the beare Key components used to query a document in a Database
    ''' </summary>
    Public Class IDResponse
        ''' <summary>
        ''' Deserialization maps these one-letter fields, so the ID query must project its
        ''' values under exactly these names.
        ''' </summary>
        <JsonProperty("i")>
        Public Property DatabaseID As String
        <JsonProperty("d")>
        Public Property DocumentID As String
        <JsonProperty("s")>
        Public Property DocumentStatus As String

        Public Overrides Function ToString() As String
            ' For example, DocumentID "p7", DatabaseID "a1" and status "1" give "p7#a1(1)".
            ' This differs from the "@" form used by UniqueID.
            Return String.Format("{0}#{1}({2})", DocumentID, DatabaseID, DocumentStatus)
        End Function
    End Class

   
End Class
