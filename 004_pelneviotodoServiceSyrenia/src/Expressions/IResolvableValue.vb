' Source description that IValueProvider.GetValue receives in order to resolve a value.
Namespace Expressions
Public Interface IResolvableValue

    Property ValueResourceName As String

    Property ParameterName As String

End Interface
End Namespace
