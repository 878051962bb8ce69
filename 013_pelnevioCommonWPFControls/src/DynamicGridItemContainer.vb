' A GridSplitter subclass whose default style key is its own type, so a theme can style it
' separately.
Imports System.Windows
Imports System.Windows.Controls

Public Class DynamicGridItemContainer
    Inherits GridSplitter

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(DynamicGridItemContainer), New FrameworkPropertyMetadata(GetType(DynamicGridItemContainer)))
    End Sub

End Class
