''' <summary>
''' Supplies a definition's default value by reading its DefaultValue directly; the async variant
''' wraps that same value in an already-completed task, so no work is deferred.
''' </summary>
Public Class DefaultValueProvider
    Implements IDefaultValueProvider

    Public Function GetDefaultValue(definitionContext As Definition.DefinitionBase) As Object Implements IDefaultValueProvider.GetDefaultValue
        Return definitionContext.DefaultValue
    End Function

    Public Function GetDefaultValueAsync(definitionContext As Definition.DefinitionBase) As Task(Of Object) Implements IDefaultValueProvider.GetDefaultValueAsync
        Return Threading.Tasks.Task.FromResult(Of Object)(definitionContext.DefaultValue)
    End Function
End Class
