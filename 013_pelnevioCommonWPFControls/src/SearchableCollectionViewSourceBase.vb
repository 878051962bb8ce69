' CollectionViewSource base that filters items of type T by a stored SearchPattern and an
' overridable asynchronous check. TriggerSearch stores the pattern and refreshes the view. The
' refresh raises Filter for each item, and On_Filter routes each one through _Filter: cast to T,
' await _CustomMatch, then test the pattern.
Imports System.Windows
Imports pelnevio.Common.Logging
Imports System.Windows.Data
Imports pelnevio.Common.Utilities

Public MustInherit Class SearchableCollectionViewSourceBase(Of T As IFindable)
    Inherits System.Windows.Data.CollectionViewSource
    Implements ISearchable(Of T)

    Private Shared ReadOnly log As LogService =
       New LogService(NLog.LogManager.GetCurrentClassLogger)

    Protected Sub New()
        MyBase.New()
    End Sub

#Region "ISearchable implementation"
    Public Event SearchCompleted As ISearchable(Of T).SearchCompletedEventHandler Implements ISearchable(Of T).SearchCompleted
    Private Event ISearchable_SearchCompleted As ISearchable.SearchCompletedEventHandler Implements ISearchable.SearchCompleted

    Private _SearchPattern As SearchPattern
    Public Sub TriggerSearch(SearchOptions As SearchPattern) Implements ISearchable(Of T).TriggerSearch
        _SearchPattern = SearchOptions
        TryRefresh()
    End Sub
    Public Sub TriggerSearch(SearchOptions As SearchPattern, token As String) Implements ISearchable(Of T).TriggerSearch
        TriggerSearch(SearchOptions)
    End Sub
#End Region

    ''' <summary>
    ''' Default accepts every item. An override should return an already completed task, because the
    ''' filter result counts only if it is known before the Filter handler returns.
    ''' </summary>
    Protected Overridable Function _CustomMatch(objectToFilter As T) As Task(Of Boolean)
        Return Task.FromResult(True)
    End Function

    Protected Function MatchSearchText(item As T) As Boolean
        ' With no pattern every item passes; otherwise the item must report at least one match for
        ' the pattern.
        If _SearchPattern Is Nothing Then Return True Else Return item.Matches(_SearchPattern) > 0
    End Function

    Protected Sub TryRefresh()
        Try
            ' Refreshing re-runs the filter over all items; View is Nothing until a Source is set.
            If View IsNot Nothing Then View.Refresh()
        Catch ex As Exception
            ' Could fail on initialization.  It's ok.
        End Try
    End Sub

    Protected Overridable Sub _OnRegister(service As ISearchService)

    End Sub
    Public Sub OnRegister(service As ISearchService) Implements ISearchable.OnRegister
        _OnRegister(service)
    End Sub

    Protected Async Function _Filter(obj As Object) As Task(Of Boolean)
        Dim objectToFilter As T
        Try
            ' Implicit conversion from Object to T; an item that isn't a T throws, is logged and
            ' is rejected.
            objectToFilter = obj
            Dim result = Await _CustomMatch(objectToFilter)
            If result Then
                Return MatchSearchText(objectToFilter)
            End If
            Return False
        Catch ex As Exception
            log.Warn("No object to filter", Nothing)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Async Sub: e.Accepted is set after the Await, which happens before the handler returns only
    ''' when _Filter's task completes synchronously.
    ''' </summary>
    Private Async Sub On_Filter(sender As Object, e As FilterEventArgs) Handles Me.Filter
        e.Accepted = Await _Filter(e.Item)
    End Sub

End Class
