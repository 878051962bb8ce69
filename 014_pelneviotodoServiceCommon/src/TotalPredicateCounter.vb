
''' <summary>
''' Counts the occurrences of a specified predicate when passing the collection result
''' </summary>
Public Class TotalPredicateCounter(Of TSubject)
    Inherits CounterBag(Of TSubject).CounterEntry(Of Double, Double)

  End Class
