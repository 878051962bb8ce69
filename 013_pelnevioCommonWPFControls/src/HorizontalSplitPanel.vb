' Horizontal split panel: IsHorizontal always returns True, so the base class resizes column
' widths, and the static constructor registers this type's own default style.
Imports System.Windows

Public Class HorizontalSplitPanel
    Inherits SplitPanelBase

    Private _IsHorizontal As Boolean = True

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(HorizontalSplitPanel), _
            New FrameworkPropertyMetadata(GetType(HorizontalSplitPanel)))
    End Sub

    Public Overrides ReadOnly Property IsHorizontal As Boolean
        Get
            Return _IsHorizontal
        End Get
    End Property
End Class
