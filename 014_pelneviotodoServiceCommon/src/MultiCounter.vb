''' <summary>
''' Counts the number of subjects of a dedicated category
''' Can be used to count the number of invoices, but not the sum of prices of these invoices
''' </summary>
''' <remarks></remarks>
Public Class MultiCategoryCounter(Of TSubject)
    Inherits CounterBag(Of TSubject).CounterEntry(Of List(Of String), Dictionary(Of String, Double))

    ''' <summary>
    ''' The third lambda argument is not used. Each counter starts from an empty dictionary
    ''' keyed by category name, holding Double values.
    ''' </summary>
    Public Sub New(name As String, counter As CountDelegate)
        MyBase.New(name, counter,
                   Function(n, o, c) CounterHelpers.CountMultiCategoryResults(Of String)(n, o),
                   Function() New Dictionary(Of String, Double))
    End Sub
End Class

''' <summary>
''' counts a double property of the subject, i.e. the sum of prices of invoices
''' </summary>
''' <remarks></remarks>
Public Class MultiCategorySummator(Of TSubject)
    Inherits CounterBag(Of TSubject).CounterEntry(Of List(Of KeyValuePair(Of String, Double)), Dictionary(Of String, Double))

    ''' <summary>
    ''' Same shape as MultiCategoryCounter, but the results are summed per category rather than
    ''' counted.
    ''' </summary>
    Public Sub New(name As String, counter As CountDelegate)
        MyBase.New(name, counter,
                   Function(n, o, c) CounterHelpers.SumUpMultiCategoryResults(Of String)(n, o),
                   Function() New Dictionary(Of String, Double))
    End Sub
End Class
