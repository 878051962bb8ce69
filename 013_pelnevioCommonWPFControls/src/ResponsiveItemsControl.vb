' Declares an ItemsControl whose static constructor makes it use its own theme style rather than
' ItemsControl's.
Imports System.Windows
Imports System.Windows.Controls

Public Class ResponsiveItemsControl
    Inherits ItemsControl

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(ResponsiveItemsControl), New FrameworkPropertyMetadata(GetType(ResponsiveItemsControl)))
    End Sub


End Class
