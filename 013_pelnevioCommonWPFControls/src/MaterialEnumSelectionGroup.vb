''' <summary>
''' Enum selector with its own default style key, so the theme supplies its template.
''' </summary>
Public Class MaterialEnumSelectionGroup
    Inherits EnumSelectorBase

    Public Sub New()
    End Sub

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(MaterialEnumSelectionGroup), New FrameworkPropertyMetadata(GetType(MaterialEnumSelectionGroup)))
    End Sub

End Class
