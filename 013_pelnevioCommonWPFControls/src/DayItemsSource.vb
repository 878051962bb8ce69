' Narrows a searchable collection view to the items whose date span fits ReferenceDate. An item
' stays in the view only if the inherited search filter accepts it and its FitsRange result
' against ReferenceDate is positive. Live filtering runs this test again whenever an item's
' HasChanged property changes.
Imports pelnevio.Common.Utilities
Imports System.Windows
Imports System.Windows.Data

Public Class DayItemsSource
    Inherits SearchableCollectionViewSourceBase

    Public Shared ReadOnly ReferenceDateProperty As DependencyProperty = DependencyProperty.Register("ReferenceDate", GetType(Date), GetType(DayItemsSource), New PropertyMetadata(Nothing))
    Public Property ReferenceDate As Date
        Get
            Return CDate(GetValue(ReferenceDateProperty))
        End Get
        Set(value As Date)
            SetValue(ReferenceDateProperty, value)
        End Set
    End Property

    Public Sub New()
        AddHandler Filter, AddressOf DayItemsSource_Filter

        IsLiveFilteringRequested = True
        LiveFilteringProperties.Add("HasChanged")
    End Sub


    Private Async Sub DayItemsSource_Filter(sender As Object, e As FilterEventArgs)
        Dim item = TryCast(e.Item, ITimelineItem)
        ' AndAlso short-circuits, so the date test runs only for items the search filter has
        ' already accepted.
        e.Accepted = Await _Filter(e.Item) AndAlso (ReferenceDate.FitsRange(item.BeginDate, item.EndDate) > 0)
    End Sub
End Class
