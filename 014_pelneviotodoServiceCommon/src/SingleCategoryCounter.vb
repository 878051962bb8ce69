''' <summary>
''' Holds information on a single category entry
''' </summary>
Public Class SingleCategoryCounter(Of TSubject)
  Inherits CounterBag(Of TSubject).CounterEntry(Of String, Dictionary(Of String, Double))

End Class
