' Turns the counter's dictionary into statistic rows, one per key, with the key as value and the
' number as count. It sums the numbers into TotalCount, and an optional formatter supplies row
' text.
Imports pelnevio.todoService.Behaviors
Imports pelnevio.todoService.Common

''' <summary>
''' Common class for watching a dictionary of source, double pairs for changes.
''' </summary>
Public MustInherit Class ViewCountDictionary(Of TSource, TOptions As StatOptionsBase)

    Inherits StatisticViewBase(Of Dictionary(Of TSource, Double), TOptions)

    Protected Sub New()

    End Sub

    Protected _Formatter As Func(Of TSource, String)

    Protected Overrides Sub _SetData(data As Dictionary(Of TSource, Double))

        For Each kvp In data
            If _Formatter IsNot Nothing Then
                ' The lambda reads _Formatter each time Text is read, so later changes to the
                ' field affect rows already built.
                Rows.Add(New StatisticViewBase.Row(Me, kvp.Key, kvp.Value, Function(input) _Formatter(input)))
            Else
                Rows.Add(New StatisticViewBase.Row(Me, kvp.Key, kvp.Value))
            End If
            _TotalCount += kvp.Value
        Next
    End Sub


End Class
