' Provides a WPF search-and-select control whose search results are shown in a popup and whose
' chosen entries go into the bound ItemsSource list. Search-completed events reach
' SearchCompletedHandler and UpdateResults, which refill SearchResults on the UI thread. When
' AllowDoubles is off, results already present in ItemsSource are dropped and counted. Selected
' results are added through AddItem, and remove or swap requests from the items control edit the
' same list. Every lookup or write against ItemsSource first goes through ConvertItem, so the list
' holds converted values whenever a converter is attached.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports GalaSoft.MvvmLight
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls.Extensions
Imports pelnevio.todoService.Common


''' <summary>
''' INotifyPropertyChanged is needed because SearchResults and SearchResultCount are plain
''' properties, not dependency properties, so bindings only refresh when RaisePropertyChanged is
''' called for them.
''' </summary>
Public Class SmartSearchControl
    Implements IInteractionHandler
    Implements INotifyPropertyChanged

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    Public Sub New()
        InitializeComponent()
        ' The items control only reports removals and swaps; this control carries them out.
        AddHandler _SmartSearchItemsControl.ItemRemoved, AddressOf OnRemoveItem
        AddHandler _SmartSearchItemsControl.ItemSwapped, AddressOf DoSwapItem
    End Sub
#Region "ItemTemplate"
    Public Shared ReadOnly ItemTemplateProperty As DependencyProperty =
      DependencyProperty.Register("ItemTemplate", GetType(DataTemplate), GetType(SmartSearchControl),
      New PropertyMetadata(Nothing))

    ' Default ist vom Content aus Styles gesetzte Template
    Public Property ItemTemplate As DataTemplate
        Get
            Return CType(GetValue(ItemTemplateProperty), DataTemplate)
        End Get
        Set
            SetValue(ItemTemplateProperty, Value)
        End Set
    End Property
#End Region

#Region "SearchItemTemplate"
    Public Shared ReadOnly SearchItemTemplateProperty As DependencyProperty =
      DependencyProperty.Register("SearchItemTemplate", GetType(DataTemplate), GetType(SmartSearchControl),
      New PropertyMetadata(Nothing))

    Public Property SearchItemTemplate As DataTemplate
        Get
            Return CType(GetValue(SearchItemTemplateProperty), DataTemplate)
        End Get
        Set
            SetValue(SearchItemTemplateProperty, Value)
        End Set
    End Property
#End Region

#Region "Items"
    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty =
     DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(SmartSearchControl), New PropertyMetadata())

    Public Property ItemsSource As IEnumerable
        Get
            Return CType(GetValue(ItemsSourceProperty), IEnumerable)
        End Get
        Set
            SetValue(ItemsSourceProperty, Value)
        End Set
    End Property
#End Region

#Region "SearchProvider"
    Public Shared ReadOnly SearchProviderProperty As DependencyProperty =
      DependencyProperty.Register("SearchProvider", GetType(ISearchable), GetType(SmartSearchControl),
      New PropertyMetadata(Nothing))

    Public Property SearchProvider As ISearchable
        Get
            Return CType(GetValue(SearchProviderProperty), ISearchable)
        End Get
        Set
            SetValue(SearchProviderProperty, Value)
        End Set
    End Property
#End Region

#Region "SeachResults"
#End Region

#Region "SearchResults"
    ''' <summary>
    ''' Defaults to True. The same flag governs filtering in _UpdateResults and the duplicate check
    ''' in AddItem.
    ''' </summary>
    Public Shared ReadOnly AllowDoublesProperty As DependencyProperty =
      DependencyProperty.Register("AllowDoubles", GetType(Boolean), GetType(SmartSearchControl), New PropertyMetadata(True))

    Private _SearchResults As ObjectModel.ObservableCollection(Of SearchResult)
    ''' <summary>
    ''' Created lazily on first access, so callers never see Nothing. The same instance is cleared
    ''' and refilled on every search rather than replaced.
    ''' </summary>
    Public ReadOnly Property SearchResults As ObjectModel.ObservableCollection(Of SearchResult)
        Get
            If _SearchResults Is Nothing Then
                _SearchResults = New ObjectModel.ObservableCollection(Of SearchResult)
            End If
            Return _SearchResults
        End Get
    End Property

    Public Property AllowDoubles As Boolean
        Get
            Return CType(GetValue(AllowDoublesProperty), Boolean)
        End Get
        Set
            SetValue(AllowDoublesProperty, Value)
        End Set
    End Property

#End Region
#Region "MinSelectionCount"
    Public Shared ReadOnly MinSelectionCountProperty As DependencyProperty =
     DependencyProperty.Register("MinSelectionCount", GetType(Integer), GetType(SmartSearchControl), New PropertyMetadata(0))

    Public Property MinSelectionCount As Integer
        Get
            Return CType(GetValue(MinSelectionCountProperty), Integer)
        End Get
        Set
            SetValue(MinSelectionCountProperty, Value)
        End Set
    End Property
#End Region
#Region "MaxSelectionCount"
    ''' <summary>
    ''' Defaults to 99. AddItem refuses new entries once ItemsSource already holds this many.
    ''' </summary>
    Public Shared ReadOnly MaxSelectionCountProperty As DependencyProperty =
     DependencyProperty.Register("MaxSelectionCount", GetType(Integer), GetType(SmartSearchControl), New PropertyMetadata(99))

    Public Property MaxSelectionCount As Integer
        Get
            Return CType(GetValue(MaxSelectionCountProperty), Integer)
        End Get
        Set
            SetValue(MaxSelectionCountProperty, Value)
        End Set
    End Property
#End Region
#Region "SearchResultCount"
    Dim _SearchResultCount As String
    ''' <summary>
    ''' Rebuilt on every read from SearchResults.Count and RemovedResults. For example, 2 kept
    ''' results and 1 filtered one give "2 Suchergebnisse (1 entfernt)".
    ''' </summary>
    Public ReadOnly Property SearchResultCount As String
        Get
            If SearchResults Is Nothing OrElse SearchResults.Count = 0 Then
                _SearchResultCount = "keine Suchergebnisse"
            Else
                _SearchResultCount = SearchResults.Count.ToString & " Suchergebnisse"
            End If

            If RemovedResults > 0 Then _SearchResultCount &= " (" & RemovedResults & " entfernt)"

            Return _SearchResultCount
        End Get
    End Property

    Friend Sub UpdateResults(e As SearchCompletedEventArgs)
        ' Search completion may arrive off the UI thread. This marshals the update onto the
        ' dispatcher, or runs it directly when already on the UI thread, because the collection
        ' and popup are UI-bound.
        GalaSoft.MvvmLight.Threading.DispatcherHelper.CheckBeginInvokeOnUI(Sub() _UpdateResults(e))
    End Sub

    ''' <summary>
    ''' A failing add is logged and reported as False instead of aborting the whole result loop.
    ''' </summary>
    Private Function TryAdd(result As SearchResult) As Boolean
        Try
            SearchResults.Add(result)
            Return True
        Catch ex As Exception
            log.Warn(ex, "On Adding Result" & result.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the previous result set, then notifies bindings, sets the preselection and opens
    ''' the popup. Any exception is logged and leaves the popup state unchanged.
    ''' </summary>
    Private Sub _UpdateResults(e As SearchCompletedEventArgs)
        Try
            SearchResults.Clear()
            RemovedResults = 0
            For Each Result In e.Results
                ' Without an ItemsSource there is nothing to compare against, so every result is
                ' kept.
                If AllowDoubles OrElse ItemsSource Is Nothing Then
                    TryAdd(Result)
                Else
                    Dim _found = False
                    For Each _itemin In ItemsSource
                        ' The result is converted before comparing because ItemsSource stores
                        ' converted values. Example: 3 results, one of which matches an entry
                        ' already in the list, leave 2 in SearchResults and RemovedResults = 1.
                        If Object.Equals(ConvertItem(Result.ResultData), _itemin) Then
                            _found = True
                            Exit For
                        End If
                    Next

                    If Not _found Then
                        TryAdd(Result)
                    Else
                        RemovedResults += 1
                    End If
                End If
            Next

            ' RemovedResults is an auto-property without notification, so the count text is raised
            ' explicitly here after the loop.
            RaisePropertyChanged("SearchResultCount")
            RaisePropertyChanged("SearchResults")

            ' An empty search text leaves nothing preselected. Otherwise the first result is
            ' preselected so a confirm picks it.
            If _SearchBox.CurrentText = "" Then
                _SearchResultSelection.SelectedIndex = -1
            Else
                _SearchResultSelection.SelectedIndex = 0
            End If
            _PopUpSearchResults.IsOpen = True

        Catch ex As Exception
            log.Warn(ex, "On Update Results")
        End Try
    End Sub

    Friend Sub SearchCompletedHandler(sender As Object, e As SearchCompletedEventArgs)
        UpdateResults(e)
    End Sub

    ''' <summary>
    ''' Reset to 0 at the start of each _UpdateResults and incremented once per filtered result.
    ''' </summary>
    Public Property RemovedResults As Integer

#End Region

#Region "Content Adding Removing"

#Region "Deletion Confirmation"
    Public Shared ReadOnly ConfirmDeletionProperty As DependencyProperty =
      DependencyProperty.Register("ConfirmDeletion", GetType(Boolean), GetType(SmartSearchItemsControl),
      New PropertyMetadata(False))

    Public Property ConfirmDeletion As Boolean
        Get
            Return CType(GetValue(ConfirmDeletionProperty), Boolean)
        End Get
        Set
            SetValue(ConfirmDeletionProperty, Value)
        End Set
    End Property
#End Region

    ' Element anfordern
    Private Sub OnRemoveItem(sender As Object, e As SmartSearchItemsControl.RemoveItemEventArgs)
        ' Without confirmation the item is removed immediately. Otherwise an attached confirmer is
        ' preferred, with a modal message box as the fallback.
        If Not ConfirmDeletion Then
            CommitRemove(e.ItemData)
            Return
        End If

        If Extensions.Interaction.GetConfirmer(Me) Is Nothing Then
            If MsgBox(String.Format("{0} wirklich entfernen?", e.ItemData.ToString), vbYesNo, "Bitte bestätigen") = vbYes Then CommitRemove(e.ItemData)
        Else
            ' The confirmer answers through a callback, so the removal happens only when and if it
            ' reports Confirmed.
            Extensions.Interaction.GetConfirmer(Me).GetConfirmation($"Möchten Sie {e.ItemData.ToString} wirklich entfernen?",
                               Sub(answer)
                                   If answer = IConfirmer.Confirmations.Confirmed Then CommitRemove(e.ItemData)
                               End Sub)
        End If
    End Sub

    Private Sub CommitRemove(item As Object)
        Dim _ItemsSource As IList = TryCast(ItemsSource, IList)

        ' The item is converted first so it matches the stored value. IList.Remove drops the first
        ' match, and nothing happens when ItemsSource is not an IList.
        If _ItemsSource IsNot Nothing Then _ItemsSource.Remove(ConvertItem(item))
    End Sub

    ' Element verschieben 
    Private Sub DoSwapItem(sender As Object, e As SmartSearchItemsControl.SwapItemsEventArgs)
        Dim _ItemsSource As IList = TryCast(ItemsSource, IList)

        If _ItemsSource IsNot Nothing Then
            _ItemsSource.Remove(ConvertItem(e.SourceData))
            ' The target index is read after the source was removed, so the source lands directly
            ' after the target. Example: [A,B,C] with A dropped on C becomes [B,C] and then
            ' [B,C,A]. If the target is not found, IndexOf gives -1 and the item is inserted at 0.
            _ItemsSource.Insert(_ItemsSource.IndexOf(ConvertItem(e.TargetData)) + 1, ConvertItem(e.SourceData))
            ClosePopUp()
        End If
    End Sub

    ' Add Item to ItemSource
    Friend Sub AddItem(item As Object)
        Try
            ' If ItemsSource is not an IList, the Count access below throws, and the catch only
            ' logs, so nothing is added.
            Dim _ItemsSource As IList = TryCast(ItemsSource, IList)
            Dim _item = ConvertItem(item)

            ' Example: with MaxSelectionCount 3 and 3 entries already present, the add is skipped
            ' silently. Duplicates are skipped only when AllowDoubles is False.
            If _ItemsSource.Count < MaxSelectionCount Then
                If AllowDoubles OrElse Not _ItemsSource.Contains(_item) Then
                    _ItemsSource.Add(_item)
                End If
            End If
            _ItemsSource = Nothing
        Catch ex As Exception
            log.Warn(ex, "Error while Adding Item")
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Uses the value converter attached via ConverterHelper when one is set, asking for target
    ''' type Long in the current culture. With no converter the item passes through unchanged.
    ''' </summary>
    Private Function ConvertItem(item As Object) As Object
        If GetValue(ConverterHelper.ValueConverterProperty) Is Nothing Then
            Return item
        Else
            Return ConverterHelper.GetValueConverter(Me).Convert(item, GetType(Long), Nothing, Globalization.CultureInfo.CurrentCulture)
        End If
    End Function

#Region "InsideControls"
    Dim _InsideControls As List(Of Object)
    ''' <summary>
    ''' Created together with the control and given a back reference to it, so the field and this
    ''' control share one instance for their lifetime.
    ''' </summary>
    Dim _SearchBox As New SmartSearchField With {
            .SmartSearchControl = Me,
            .WatermarkText = LocalizationProvider.GetLocalizedValue("text_searchtext")}

    ''' <summary>
    ''' Lazily builds a one-element list containing the search field, for the template to host.
    ''' </summary>
    Public ReadOnly Property InsideControls As IEnumerable
        Get
            If _InsideControls Is Nothing Then
                _InsideControls = New List(Of Object) From {
                    _SearchBox
                   }
            End If
            Return _InsideControls
        End Get
    End Property
#End Region

#Region "HelpAdorner"
    Public Shared ReadOnly ShowHelpAdornerProperty As DependencyProperty =
      DependencyProperty.Register("ShowHelpAdorner", GetType(Boolean), GetType(SmartSearchControl), New PropertyMetadata(Nothing))

    Public Property ShowHelpAdorner As Boolean
        Get
            Return CType(GetValue(ShowHelpAdornerProperty), Boolean)
        End Get
        Set
            SetValue(ShowHelpAdornerProperty, Value)
        End Set
    End Property

#End Region

#Region "Manual Popup"
    Public Event PropertyChanged(obj As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The second RelayCommand argument is keepTargetAlive = False. CanExecute is not supplied, so
    ''' the command is always enabled.
    ''' </summary>
    Private _ManualPopupToggleCommand As Windows.Input.ICommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf OnManualPopupToggle, False)
    Public ReadOnly Property ManualPopupToggleCommand As Windows.Input.ICommand
        Get
            Return _ManualPopupToggleCommand
        End Get
    End Property

    ''' <summary>
    ''' Clears the text and runs an empty search so the popup opens with the full, unfiltered result
    ''' list.
    ''' </summary>
    Private Sub OnManualPopupToggle()
        _SearchBox.CurrentText = ""
        _SearchBox.SearchFor("")
        _PopUpSearchResults.IsOpen = True
    End Sub

#End Region


    ''' <summary>
    ''' Also clears the search text, so the next opening starts from an empty query. Swaps and
    ''' global interaction messages call this.
    ''' </summary>
    Friend Sub ClosePopUp()
        _PopUpSearchResults.IsOpen = False
        _SearchBox.CurrentText = ""
    End Sub

    Private Sub SSIC_MouseDown(sender As Object, e As MouseButtonEventArgs)
        log.Debug("Wanting to focus")
        _SearchBox.SetFocus()
    End Sub

    Public Sub RecieveMessage(message As Extensions.Interaction.InteractionMessage) Implements IInteractionHandler.RecieveMessage
        ' Only global interaction messages close the popup. Other message types are ignored.
        If TypeOf message Is Extensions.Interaction.GlobalInteractionMessage Then
            ClosePopUp()
        End If
    End Sub

#Region "Selection Functions"
    Private Sub _Select_All(sender As Object, e As RoutedEventArgs)
        _SearchResultSelection.SelectAll()
    End Sub
    ''' <summary>
    ''' Each selected result's data is added individually, and a failure on one item is swallowed so
    ''' the rest are still added. The Finally resets the search field even if enumeration fails.
    ''' </summary>
    Private Sub _Select_Confirm(sender As Object, e As RoutedEventArgs)
        Try
            For Each item In _SearchResultSelection.SelectedItems
                Try
                    AddItem(CType(item, SearchResult).ResultData)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        Finally
            _SearchBox.Reset()
        End Try
    End Sub
    Private Sub _Select_None(sender As Object, e As RoutedEventArgs)
        _SearchResultSelection.SelectedItems.Clear()
    End Sub
    ''' <summary>
    ''' Inverts the selection. The unselected items are snapshotted first because the selection is
    ''' cleared before re-selecting. Example: A, B, C with B selected ends with A and C selected.
    ''' </summary>
    Private Sub _Select_Reverse(sender As Object, e As RoutedEventArgs)
        Try
            Dim ReverseList As New Collection

            ' Alle Items in Reverse List packen
            For Each _item In _SearchResultSelection.Items
                If Not _SearchResultSelection.SelectedItems.Contains(_item) Then _
                   ReverseList.Add(_item)
            Next

            ' Selektion aufheben und Reverse Einträge selektieren
            _SearchResultSelection.SelectedItems.Clear()
            For Each item In ReverseList
                _SearchResultSelection.SelectedItems.Add(item)
            Next

        Catch ex As Exception
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Used for SearchResults and SearchResultCount, which have no dependency-property change
    ''' notification of their own.
    ''' </summary>
    Protected Sub RaisePropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub


End Class
