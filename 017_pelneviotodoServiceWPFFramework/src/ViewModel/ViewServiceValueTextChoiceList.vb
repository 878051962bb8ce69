' Maps a multi-choice field whose stored items are choice value strings onto the definition's
' choice objects. Each string is looked up in the definition's Choices, and entries compare and
' convert back by ChoiceValue. Formatting is delegated to the choice list helper, and XML export
' to each choice object.
Namespace ViewModel
Public Class ViewServiceValueTextChoiceList
    Inherits ViewServiceValueListProxyBase(Of String, DefinitionChoiceBase, String, Definition.DefinitionIntegerMulti)

    Public Sub New(SourceViewProperty As ViewServiceProperty)
        MyBase.New(SourceViewProperty, False)
    End Sub
    Public Overrides Function GetSingleModelValueFromViewValue(singleViewValue As DefinitionChoiceBase) As String
        Return singleViewValue.ChoiceValue
    End Function

    Protected Overrides Function CompareSingleValueTo(value As DefinitionChoiceBase, compareTo As String) As Boolean
        Return value.ChoiceValue = compareTo
    End Function
    Public Overrides Function GetSingleViewValueFromSingleModelValue(singleModelValue As String) As DefinitionChoiceBase
        ' Conversion here is synchronous (isAsync is False in the constructor), so this is the
        ' translator the base list calls for each stored string.
        Return _SourceViewProperty.Definition.Choices.GetChoiceByValue(singleModelValue)
    End Function

    Public Overrides Function GetFormattedValueFromViewValue(viewValue As ComparableCollection(Of DefinitionChoiceBase, String)) As String
        Return ViewServiceValueHelpers.FormatChoiceList(viewValue)
    End Function
    Public Overrides Function GetXElementsFromSingleValue(val As DefinitionChoiceBase) As IEnumerable(Of XElement)
        Return val.GetXElements
    End Function
End Class
End Namespace
