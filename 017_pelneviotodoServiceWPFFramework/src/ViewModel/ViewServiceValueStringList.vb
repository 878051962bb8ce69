' List of strings for a multi-text definition. Strings serve as both model and view values, so
' only formatting is overridden, via the shared generic list formatter.
Namespace ViewModel
Public Class ViewServiceValueStringList
    Inherits ViewServiceValueListProxyBaseDirect(Of String, Definition.DefinitionTextMulti)
    Public Sub New(SourceViewProperty As ViewServiceProperty)
        MyBase.New(SourceViewProperty)
    End Sub
    Public Overrides Function GetFormattedValueFromViewValue(viewValue As ComparableCollection(Of String, String)) As String
        Return ViewServiceValueHelpers.FormatGenericList(viewValue)
    End Function

End Class

End Namespace
