Imports System.Globalization
Imports pelnevio.todoService.WPFFramework.ViewModel.AutoFilters

''' <summary>
''' The library grid's column filters (ViewModel/AutoFilters): the filter a user sets on a column
''' becomes a Flee expression that each row's cell value is matched against.
''' </summary>
Public Class ColumnFilterTests

    Private Shared Function DateFilterFor(mode As FilterViewBase.DateFilterModes, lower As Date, higher As Date) As DateFilter
        Dim filter As New DateFilter(Nothing, Nothing, Nothing)
        ' As the grid does: the choices open, the user picks, the choices close.
        filter.ChoicesOpen = True
        filter.Mode = mode
        filter.LowerDate = lower
        filter.HigherDate = higher
        filter.ChoicesOpen = False
        Return filter
    End Function

    <Fact>
    Public Sub DateFilterBetweenKeepsTheRowsOfThoseDays()
        Dim culture = CultureInfo.CurrentCulture
        ' The program's users work in German, where the expression's argument separator is ";".
        CultureInfo.CurrentCulture = New CultureInfo("de-DE")
        Try
            ' Both bound days count in full. 8:30 on the 10th and 23:00 on the 12th match, while
            ' 23:59 on the 9th and midnight on the 13th do not.
            Dim filter = DateFilterFor(FilterViewBase.DateFilterModes.Between, #3/10/2024#, #3/12/2024#)
            Assert.True(filter.Match(#3/10/2024 8:30:00 AM#))
            Assert.True(filter.Match(#3/12/2024 11:00:00 PM#))
            Assert.False(filter.Match(#3/9/2024 11:59:00 PM#))
            Assert.False(filter.Match(#3/13/2024#))
        Finally
            CultureInfo.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub DateFilterAfterAndBeforeUseTheirOwnBound()
        ' After reads only LowerDate: its HigherDate is set far in the past and is ignored. Before
        ' reads only HigherDate, and 18:00 on the bound day still matches, so that day counts in
        ' full.
        Dim after = DateFilterFor(FilterViewBase.DateFilterModes.After, #3/10/2024#, #1/1/2000#)
        Assert.True(after.Match(#4/1/2024#))
        Assert.False(after.Match(#3/9/2024#))
        Dim before = DateFilterFor(FilterViewBase.DateFilterModes.Before, #1/1/2100#, #3/10/2024#)
        Assert.True(before.Match(#3/10/2024 6:00:00 PM#))
        Assert.False(before.Match(#3/11/2024#))
    End Sub

    <Fact>
    Public Sub NumberFilterKeepsTheRowsWithTheTypedNumber()
        Dim filter As New WholeNumberFilter(Nothing, Nothing)
        ' The typed "42" matches both a Long and an Integer cell value of 42, but not 7.
        filter.UserText = "42"
        Assert.True(filter.Match(42L))
        Assert.True(filter.Match(42))
        Assert.False(filter.Match(7L))
    End Sub

    <Fact>
    Public Sub ChoiceFilterLeavesOutEveryExcludedChoice()
        pelnevio.Common.Utilities.XMLHelper.Init(New Reflection.Assembly() {GetType(DefinitionChoiceBasic).Assembly})
        Dim filter As New ListSelectionFilter(New Definition.DefinitionInteger(), Nothing, Nothing)
        For Each value In {"1", "2", "3"}
            filter.AddChoice(New DefinitionChoiceBasic With {.ChoiceValue = value})
        Next
        ' The first two choices, values 1 and 2, are excluded and the third keeps its default.
        ' ApplyChoicesCommand then puts the choices into effect, so only 3 passes.
        filter.MatchEntries(0).Selection = FilterViewBase.SelectionChoices.MustNotContain
        filter.MatchEntries(1).Selection = FilterViewBase.SelectionChoices.MustNotContain
        filter.ApplyChoicesCommand.Execute(Nothing)

        Assert.False(filter.Match(1L))
        Assert.False(filter.Match(2L))
        Assert.True(filter.Match(3L))
    End Sub

End Class
