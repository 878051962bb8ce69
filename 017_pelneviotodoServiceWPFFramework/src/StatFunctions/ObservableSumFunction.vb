' Sums grid values for an Xceed DataGrid statistic. Each value is read as an ObservableValueBase,
' and its Value text is added when it parses as a Double. Reset clears the running total, and
' GetResult wraps the total in a StaticValue.
Imports Xceed.Wpf.DataGrid.Stats
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel

Namespace StatFunctions
Public Class ObservableSumFunction
    Inherits Xceed.Wpf.DataGrid.Stats.SumFunction

    Dim _Sum As Double = 0
    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    Protected Overrides Sub Reset()
        _Sum = 0
    End Sub

    Sub New(resultPropertyName As String, sourcePropertyName As String)
        MyBase.New(resultPropertyName, sourcePropertyName)
    End Sub

    Protected Overrides Sub Accumulate(values() As Object)
        For Each v As ObservableValueBase In values
            Try
                If v.Value IsNot Nothing Then
                    Dim d As Double = 0
                    ' Text that fails to parse adds nothing. For example, "abc" is skipped and "3"
                    ' adds 3. Parsing follows the current culture.
                    If Double.TryParse(v.Value.ToString(), d) Then
                        _Sum += d
                    End If
                End If
            Catch ex As Exception
                ' A failure is logged as a warning, and the loop goes on to the next value.
                log.Warn(ex, "In Sum Function", Nothing)
            End Try
        Next
    End Sub

    Protected Overrides Function GetResult() As StatResult
        Return New StatResult(New StaticValue(Of Double)(_Sum))
    End Function
End Class

End Namespace
