Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Behaviors
Imports pelnevio.todoService.Common

Public Class CountStatisticTests

    ''' <summary>
    ''' Counts the given words: one counted subject per word, one row per distinct word.
    ''' </summary>
    Private Class WordCounter
        Inherits CounterEntryBase

        ''' <summary>
        ''' Maps each distinct word to how often it occurs.
        ''' </summary>
        Private ReadOnly _Words As New Dictionary(Of String, Double)

        Public Sub New(words As IEnumerable(Of String))
            For Each w In words
                ' A first occurrence counts up from 0, and _Count counts every word including
                ' repeats: {"rot","grün","rot","rot"} gives rot 3, grün 1 and _Count 4.
                _Words(w) = If(_Words.ContainsKey(w), _Words(w), 0) + 1
                _Count += 1
            Next
        End Sub

        Public Overrides Function GetValue() As Object
            Return _Words
        End Function

        Protected Overrides Sub _Reset()
            _Words.Clear()
        End Sub
    End Class

    Private Class WordStatistic
        Inherits ViewCountDictionary(Of String, GenericStatOptions)

        ''' <summary>
        ''' Words is read only when a counter is built, so changing it affects the next counter, not
        ''' the current one; CountersBuilt records how often GetCounter ran.
        ''' </summary>
        Public Words As String() = {}
        Public CountersBuilt As Integer

        Protected Overrides Function GetCounter(options As GenericStatOptions) As CounterEntryBase
            CountersBuilt += 1
            Return New WordCounter(Words)
        End Function
    End Class

    <Fact>
    Public Sub GetData_GivesOneRowPerValue_WithItsShareOfTheCountedSubjects()
        Dim stat As New WordStatistic With {.Words = {"rot", "grün", "rot", "rot"}}
        stat.Options = New GenericStatOptions()

        stat.GetData()

        Dim rows = stat.Rows.OrderBy(Function(r) r.Text).ToList()
        Assert.Equal({"grün", "rot"}, rows.Select(Function(r) r.Text).ToArray())
        ' Shares are count over total: 1/4 = 0.25 and 3/4 = 0.75, and TotalCount is 4.
        Assert.Equal({1.0, 3.0}, rows.Select(Function(r) r.Count).ToArray())
        Assert.Equal({0.25, 0.75}, rows.Select(Function(r) r.Percentage).ToArray())
        Assert.Equal(4.0, stat.TotalCount)
    End Sub

    <Fact>
    Public Sub ChangedOptions_RebuildTheCounter_AndAFreshGetDataReplacesTheRows()
        Dim options As New GenericStatOptions()
        Dim stat As New WordStatistic With {.Words = {"rot"}}
        stat.Options = options
        stat.GetData()

        stat.Words = {"blau", "blau"}
        ' Changing Words alone would leave the first counter in place; changing the options object
        ' is what makes the next GetData build a new counter, which reads the new words.
        options.IgnoreEmpty = True
        stat.GetData()

        ' Two counters were built, one per GetData; the old "rot" row is gone, and "blau" holds 2
        ' of 2 words, so its share is 1.0.
        Assert.Equal(2, stat.CountersBuilt)
        Assert.Same(options, stat.Counter.Options)
        Dim row = Assert.Single(stat.Rows)
        Assert.Equal("blau", row.Text)
        Assert.Equal(1.0, row.Percentage)
    End Sub
End Class
