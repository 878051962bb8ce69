' Supplies resolved values and holds the parameter list that RootExpression.AddParameter appends
' to.
Namespace Expressions
Public Interface IValueProvider
    Function GetParameters() As List(Of Object)
    Function GetValue(source As IResolvableValue, localValue As Object) As Object
    Sub AddParameter(name As String, value As Object)
End Interface
End Namespace
