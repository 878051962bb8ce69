' Vertical split panel: IsHorizontal always returns False, so the base class resizes row heights,
' and the static constructor registers this type's own default style.
Imports System.Windows

Public Class VerticalSplitPanel
    Inherits SplitPanelBase

    Private _IsHorizontal As Boolean = False

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(VerticalSplitPanel), _
            New FrameworkPropertyMetadata(GetType(VerticalSplitPanel)))
    End Sub

    Public Overrides ReadOnly Property IsHorizontal As Boolean
        Get
            Return _IsHorizontal
        End Get
    End Property
End Class
