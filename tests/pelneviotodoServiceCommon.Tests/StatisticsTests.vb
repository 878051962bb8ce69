Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Behaviors

''' <summary>
''' Counting and summing by category and by date, with the entries 017's statistics build.
''' </summary>
Public Class StatisticsTests

    ''' <summary>
    ''' A plain record that the counters read through their selector lambdas. The invoice with
    ''' Customer "" exercises the handling of empty values.
    ''' </summary>
    Private Class Invoice
        Public Property Customer As String
        Public Property Issued As Date
        Public Property Amount As Double
    End Class

    <Fact>
    Public Async Function CountAndSumByCategoryAndByMonth() As Task
        Dim invoices = {
            New Invoice With {.Customer = "Berg", .Issued = #2024-01-05#, .Amount = 100},
            New Invoice With {.Customer = "Alt", .Issued = #2024-01-20#, .Amount = 50},
            New Invoice With {.Customer = "Berg", .Issued = #2024-02-03#, .Amount = 25},
            New Invoice With {.Customer = "", .Issued = #2024-02-10#, .Amount = 5}}

        ' Counts invoices per customer. IgnoreValuePredicate together with IgnoreEmpty makes the
        ' "" customer be skipped and counted in Ignored instead of becoming a key.
        Dim byCustomer As New SingleCategoryCounter(Of Invoice)("Kunde", Function(i, n) i.Customer) With {
            .IgnoreValuePredicate = Function(v) v = "", .Options = New GenericStatOptions With {.IgnoreEmpty = True}}
        ' Adds up the amount of each (customer, amount) pair by key. It has no ignore predicate,
        ' so the "" customer keeps its own total of 5.
        Dim sumByCustomer As New SingleCategorySummator(Of Invoice)("Summe", Function(i, n) New KeyValuePair(Of String, Double)(i.Customer, i.Amount)) With {
            .Options = New GenericStatOptions}
        ' Month resolution files each date under the first day of its month, so 2024-01-05 and
        ' 2024-01-20 both count under 2024-01-01.
        Dim byMonth As New DateCategoryCounter(Of Invoice)("Monat", Function(i, n) i.Issued, DateResolutions.Month) With {
            .Options = New DateStatOptions}
        Dim sumByMonth As New DateCategorySummator(Of Invoice)("Summe Monat", Function(i, n) New KeyValuePair(Of Date, Double)(i.Issued, i.Amount), DateResolutions.Month) With {
            .Options = New DateStatOptions}
        ' Counts invoices with Amount of 50 or more. The amounts 100 and 50 qualify and 25 and 5
        ' do not, which gives 2.
        Dim large As New TotalPredicateCounter(Of Invoice)("Groß", Function(i) i.Amount >= 50) With {.Options = New GenericStatOptions}

        Dim bag As New CounterBag(Of Invoice)
        bag.Counters.AddRange({byCustomer, sumByCustomer, byMonth, sumByMonth, large})
        ' CountSubjectsAsync receives the sequence and its length and returns the number of
        ' subjects it processed, here 4.
        Assert.Equal(4L, Await bag.CountSubjectsAsync(invoices, invoices.Length))

        Assert.Equal(2.0, byCustomer.Value("Berg"))
        Assert.Equal(1.0, byCustomer.Value("Alt"))
        Assert.False(byCustomer.Value.ContainsKey(""))
        Assert.Equal(1L, byCustomer.Ignored)
        Assert.Equal(125.0, sumByCustomer.Value("Berg"))
        Assert.Equal(5.0, sumByCustomer.Value(""))
        Assert.Equal({#2024-01-01#, #2024-02-01#}, byMonth.Value.Keys.OrderBy(Function(d) d))
        Assert.Equal(2.0, byMonth.Value(#2024-02-01#))
        ' January adds up to 100 + 50 = 150, and February to 25 + 5 = 30.
        Assert.Equal(150.0, sumByMonth.Value(#2024-01-01#))
        Assert.Equal(30.0, sumByMonth.Value(#2024-02-01#))
        Assert.Equal(2.0, large.Value)

        ' Counting again starts from fresh values.
        Assert.Equal(1L, Await bag.CountSubjectsAsync(invoices.Take(1)))
        ' After counting only the first invoice, Berg is 1 and large is 1, not 3 and 3. Each run
        ' therefore resets the values instead of adding to the previous ones.
        Assert.Equal(1.0, byCustomer.Value("Berg"))
        Assert.Equal(1.0, large.Value)
    End Function

End Class
