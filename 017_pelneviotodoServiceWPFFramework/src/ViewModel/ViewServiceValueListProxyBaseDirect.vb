' Serves as a base for list-valued fields whose single view items and model items share one type,
' so converting an item in either direction returns it unchanged. Item comparison is fixed to
' Equals, and derived classes cannot override it.
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.Common

Namespace ViewModel
    Public MustInherit Class ViewServiceValueListProxyBaseDirect(Of TValueType, TDefinition As DefinitionFieldBase)
        Inherits ViewServiceValueListProxyBase(Of TValueType, TValueType, TValueType, TDefinition)

        Protected Sub New(ByVal SourceViewProperty As ViewServiceProperty)
            MyBase.New(SourceViewProperty, False)
        End Sub

        Public Overrides Function GetSingleViewValueFromSingleModelValue(singleModelValue As TValueType) As TValueType
            Return singleModelValue
        End Function

        Public Overrides Function GetSingleModelValueFromViewValue(singleViewValue As TValueType) As TValueType
            Return singleViewValue
        End Function

        Protected NotOverridable Overrides Function CompareSingleValueTo(value As TValueType, compareTo As TValueType) As Boolean
            ' Equals is called on value, so a Nothing item of a reference type throws here instead
            ' of comparing.
            Return value.Equals(compareTo)
        End Function


    End Class
End Namespace
