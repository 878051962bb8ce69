''' <summary>
''' Provides the information for a Date based total counter
''' </summary>
Public Class DateCategoryCounter(Of TSubject)
  Inherits CounterBag(Of TSubject).CounterEntry(Of Date, Dictionary(Of Date, Double))

  ''' <summary>
  ''' Counts subjects per date, each date reduced to the given resolution first.
  ''' </summary>
  Public Sub New(name As String, counter As CountDelegate, resolution As pelnevio.Common.Utilities.DateResolutions)
    MyBase.New(name, counter,
               Function(n, o, c) CounterHelpers.CountDateCategoryResults(n, o, resolution),
               Function() New Dictionary(Of Date, Double))
  End Sub
End Class
