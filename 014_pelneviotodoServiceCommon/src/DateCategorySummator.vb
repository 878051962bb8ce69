''' <summary>
''' Entries are date and value pairs, stored in a dictionary keyed by date.
''' </summary>
Public Class DateCategorySummator(Of TSubject)
  Inherits CounterBag(Of TSubject).CounterEntry(Of KeyValuePair(Of Date, Double), Dictionary(Of Date, Double))

End Class
