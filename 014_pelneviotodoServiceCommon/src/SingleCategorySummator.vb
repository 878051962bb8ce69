''' <summary>
''' Summates the values attached to values of a single category
''' </summary>
Public Class SingleCategorySummator(Of TSubject)
  Inherits CounterBag(Of TSubject).CounterEntry(Of KeyValuePair(Of String, Double), Dictionary(Of String, Double))
End Class
