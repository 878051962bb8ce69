
''' <summary>
''' Counts the occurrences of a specified predicate when passing the collection result
''' </summary>
Public Class TotalPredicateCounter(Of TSubject)
    Inherits CounterBag(Of TSubject).CounterEntry(Of Double, Double)

    ''' <summary>
    ''' Counts the subjects for which the predicate holds.
    ''' </summary>
    Public Sub New(name As String, predicate As Predicate(Of TSubject))
        MyBase.New(name,
                   Function(s As TSubject, e As String) CounterHelpers.CountIf(s, predicate),
                   Function(n, o, c) CounterHelpers.CountAccumulator(n, o, c),
                   Function() 0.0)
    End Sub

  End Class
