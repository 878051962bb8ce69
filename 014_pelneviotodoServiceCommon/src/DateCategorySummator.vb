''' <summary>
''' Entries are date and value pairs, stored in a dictionary keyed by date.
''' </summary>
Public Class DateCategorySummator(Of TSubject)
  Inherits CounterBag(Of TSubject).CounterEntry(Of KeyValuePair(Of Date, Double), Dictionary(Of Date, Double))

  ''' <summary>
  ''' Sums the values per date, each date reduced to the given resolution first.
  ''' </summary>
  Public Sub New(name As String, counter As CountDelegate, resolution As pelnevio.Common.Utilities.DateResolutions)
    MyBase.New(name, counter,
               Function(n, o, c) CounterHelpers.SumUpDateCategoryResults(n, o, resolution),
               Function() New Dictionary(Of Date, Double))
  End Sub

End Class
