''' <summary>
''' Enum selector whose look comes from a theme style keyed by its own type.
''' </summary>
Public Class MaterialEnumComboBox
    Inherits EnumSelectorBase

    Public Sub New()
    End Sub

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(MaterialEnumComboBox), New FrameworkPropertyMetadata(GetType(MaterialEnumComboBox)))
    End Sub
End Class
