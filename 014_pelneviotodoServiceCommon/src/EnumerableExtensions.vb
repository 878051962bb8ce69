' Test data for the cache collection: a shared collection over the integers 1 to 100, backed by
' one shared cache instance. A squaring function slowed by a random delay simulates a long-running
' source. A value wrapper doubles its key synchronously and shows -1 as a not-yet-loaded marker.
Imports pelnevio.Common.Utilities

Public Class TestValues
    Inherits ObservableCacheCollection(Of Integer, Integer)

    ''' <summary>
    ''' Created once, on first access of the type; passing 100 makes the keys run from 1 to 100.
    ''' </summary>
    Public Shared ReadOnly Property Instance As TestValues = New TestValues(100)

    Private Sub New(count As Integer)
        MyBase.New(SlowSquarerTest.Instance, GetIntegers(count))
    End Sub

    Public Shared Function GetIntegers(upUntil As Integer) As IEnumerable(Of Integer)
        Dim result As New List(Of Integer)

        ' For upUntil below 1 the loop body never runs and an empty list is returned.
        For i As Integer = 1 To upUntil
            result.Add(i)
        Next

        Return result

    End Function


    Public Shared Function WaitAwhile(Optional factor As Double = 1) As Task
        ' The delay bounds scale with factor: the default gives bounds of 1000 and 2000 ms, and
        ' factor 2 gives 2000 and 4000 ms.
        Return Task.Delay(Helpers.RandomNumber(CInt(1000 * factor), CInt(2000 * factor)))
    End Function


    Protected Friend Class SlowSquarerTest
        Inherits ObservableCacheCollection(Of Integer, Integer).CollectionCache

        Public Shared ReadOnly Property Instance As SlowSquarerTest = New SlowSquarerTest

        Private Sub New()
            MyBase.New(True)
        End Sub

    End Class

    Public Shared Async Function _CalculateSquareSlowly(key As Integer) As Task(Of Integer)

        ' The wait comes before the result, so a caller always waits at least the lower bound; key
        ' 7 then yields 49.
        Await WaitAwhile(2)

        Return key * key

    End Function

End Class


Public Class ObservableValueTest
    Inherits ObservableCacheValue(Of Integer, Integer)

    Public Sub New(key As Integer)
        ' The -1 passed first is the same marker that _GetFormattedValue tests for.
        MyBase.New(-1, TestValues.SlowSquarerTest.Instance, key)

    End Sub

    Protected Overrides Function _GetValue() As Result(Of Integer)
        ' The key is doubled, not squared, so key 5 yields 10.
        Return Result(Of Integer).FromValue(Key * 2)
    End Function

    Protected Overrides Function _GetFormattedValue(value As Result(Of Integer)) As String
        If value.IsEmpty Then
            ' Only the -1 marker gets this placeholder text; every other value is shown with its
            ' number.
            Return ""
        ElseIf value.Value = -1 Then
            Return "Noch nicht geladen"
        Else
            Return $"Die Zahl lautet {value.Value}"
        End If
    End Function
End Class
