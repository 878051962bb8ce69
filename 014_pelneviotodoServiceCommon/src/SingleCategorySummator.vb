''' <summary>
''' Summates the values attached to values of a single category
''' </summary>
Public Class SingleCategorySummator(Of TSubject)
  Inherits CounterBag(Of TSubject).CounterEntry(Of KeyValuePair(Of String, Double), Dictionary(Of String, Double))

  Public Sub New(name As String, counter As CountDelegate)
    MyBase.New(name, counter,
               Function(n, o, c) CounterHelpers.SumUpSingleCategoryResults(Of String)(n, o),
               Function() New Dictionary(Of String, Double))
  End Sub
End Class
