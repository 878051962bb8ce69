' Image value stored as a plain string. Only formatting differs: a null or empty string shows as
' the #EMPTY# marker, and any other string shows unchanged.
Namespace ViewModel
Public Class ViewServiceValueImage
    Inherits ViewServiceValueString

    Public Sub New(SourceViewProperty As ViewServiceProperty)
        MyBase.New(SourceViewProperty)
    End Sub

    Public Overrides Function GetFormattedValueFromViewValue(viewValue As String) As String
        If viewValue Is Nothing OrElse viewValue = "" Then Return "#EMPTY#"
        Return viewValue
    End Function
End Class
End Namespace
