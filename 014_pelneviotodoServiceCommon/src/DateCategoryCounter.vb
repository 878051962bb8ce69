''' <summary>
''' Provides the information for a Date based total counter
''' </summary>
Public Class DateCategoryCounter(Of TSubject)
  Inherits CounterBag(Of TSubject).CounterEntry(Of Date, Dictionary(Of Date, Double))
End Class
