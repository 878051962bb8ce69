''' <summary>
''' Holds information on a single category entry
''' </summary>
Public Class SingleCategoryCounter(Of TSubject)
  Inherits CounterBag(Of TSubject).CounterEntry(Of String, Dictionary(Of String, Double))

  Public Sub New(name As String, counter As CountDelegate)
    MyBase.New(name, counter,
               Function(n, o, c) CounterHelpers.CountSingleCategoryResults(Of String)(n, o),
               Function() New Dictionary(Of String, Double))
  End Sub

End Class
