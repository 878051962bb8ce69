' Builds the statistic for a date grid column. With a sum property, it totals that property's
' numeric values per date; otherwise it counts rows per date. Both are grouped at the options'
' date resolution and skip entries whose date is Date.MinValue. The date label formatter is set to
' the same resolution.
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Behaviors
Imports pelnevio.Common.Utilities

Namespace ViewModel.Statistics

    Public Class ViewDateCounter
        Inherits GridPropertyCounterBase(Of Date, DateStatOptions)

        Sub New(prop As TodoDataGridItemProperty)
            MyBase.New(prop)
        End Sub

        Protected Overrides Function GetCounter(options As DateStatOptions) As CounterEntryBase
            ' The lambda captures options, so each GetCounter call replaces the formatter with one
            ' for the new resolution.
            _Formatter = Function(d) d.FormatTo(options.DateResolution)

            If SumProperty IsNot Nothing Then
                ' Each row yields a pair of its category date and the summed property's number.
                ' Only the date key decides whether the row is ignored.
                Dim c = New DateCategorySummator(Of LibraryRowWrapper)($"Summe von {SumProperty.Label} über {CategoryProperty.Label}", Function(l, n) New KeyValuePair(Of Date, Double)(CType(l.GetValue(CategoryProperty.PathInfo).Value, Date), GetNumericValue(l, SumProperty)), options.DateResolution)
                c.IgnoreValuePredicate = Function(v) StatHelpers.IgnoreDate(v.Key)

                Return c
            Else
                Dim c = New DateCategoryCounter(Of LibraryRowWrapper)(CategoryProperty.Label, Function(l, n) CType(l.GetValue(CategoryProperty.PathInfo).Value, Date), options.DateResolution)
                c.IgnoreValuePredicate = AddressOf StatHelpers.IgnoreDate

                Return c
            End If
        End Function

    End Class

End Namespace
