' Counts or sums grid rows under exactly one category each, taken from the category property's
' formatted display text, so values that format the same share one category.
Imports pelnevio.Common.WPFControls.StatisticTypes
Imports pelnevio.todoService.Common

Namespace ViewModel.Statistics
Public Class ViewSingleFormattedValueCounter
    Inherits GridPropertyCounterBase(Of String, todoService.Behaviors.GenericStatOptions)

    Public Sub New(prop As TodoDataGridItemProperty)
        MyBase.New(prop)
    End Sub

    Protected Overrides Function GetCounter(options As todoService.Behaviors.GenericStatOptions) As CounterEntryBase
        If Me.SumProperty IsNot Nothing Then

            ' The ignore predicate receives the key/value pair but applies IgnoreString only to
            ' the category text, so the sum value never causes a row to be skipped.
            Dim summator As New SingleCategorySummator(Of LibraryRowWrapper)($"Summe von {Me.SumProperty.Label} über {Me.CategoryProperty.Label}", Function(l, n) New KeyValuePair(Of String, Double)(l.GetValue(Me.CategoryProperty.PathInfo).FormattedValue, GridPropertyCounterBase(Of String, todoService.Behaviors.GenericStatOptions).GetNumericValue(l, Me.SumProperty))) With {.IgnoreValuePredicate = Function(v) StatHelpers.IgnoreString(v.Key)}
            Return summator
        Else
            Dim counter As New SingleCategoryCounter(Of LibraryRowWrapper)(Me.CategoryProperty.Label, Function(l, n) l.GetValue(Me.CategoryProperty.PathInfo).FormattedValue) With {.IgnoreValuePredicate = AddressOf StatHelpers.IgnoreString}
            Return counter
        End If
    End Function

End Class
End Namespace
