' ObjectStateIndicator has no logic of its own. The static constructor makes WPF find its default
' style by this type, so the theme supplies its look.
Imports System.Windows
Imports System.Windows.Controls
Imports pelnevio.Common.Utilities

Public Class ObjectStateIndicator
    Inherits Control

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(ObjectStateIndicator), New FrameworkPropertyMetadata(GetType(ObjectStateIndicator)))
    End Sub


End Class
