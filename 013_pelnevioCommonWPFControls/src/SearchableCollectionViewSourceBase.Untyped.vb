Imports pelnevio.Common.Utilities

''' <summary>
''' The search-filtered view source for items of any findable type, for sources such as
''' DayItemsSource that add their own filter on top.
''' </summary>
Public MustInherit Class SearchableCollectionViewSourceBase
    Inherits SearchableCollectionViewSourceBase(Of IFindable)

    Protected Sub New()
        MyBase.New()
    End Sub
End Class
