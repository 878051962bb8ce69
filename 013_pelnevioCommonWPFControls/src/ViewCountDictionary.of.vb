Imports pelnevio.todoService.Behaviors
Imports pelnevio.todoService.Common

''' <summary>
''' Common class for watching a dictionary of poco, double pairs for changes.
''' </summary>
Public MustInherit Class ViewCountDictionary(Of TOptions As StatOptionsBase)

    Inherits StatisticViewBase(Of Dictionary(Of String, Double), TOptions)

    Sub New()

    End Sub

    ''' <summary>
    ''' Keys go into rows without a formatter, so each row's Text is the key string itself. GetData
    ''' resets the totals beforehand.
    ''' </summary>
    Protected Overrides Sub _SetData(data As Dictionary(Of String, Double))

        For Each kvp In data
            Rows.Add(New StatisticViewBase.Row(Me, kvp.Key, kvp.Value))
            _TotalCount += kvp.Value
        Next
    End Sub

End Class
