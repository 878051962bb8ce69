Imports pelnevio.todoService.WPFFramework.ViewModel

''' <summary>
''' A field's condition (Definition.Condition) as EvaluatedCondition builds it.
''' </summary>
Public Class ConditionEvaluatorTests

    <Fact>
    Public Sub ConditionGivesTheExpressionsValue()
        Assert.Equal(True, New ConditionEvaluator(Nothing, "1 = 1").Value)
    End Sub

End Class
