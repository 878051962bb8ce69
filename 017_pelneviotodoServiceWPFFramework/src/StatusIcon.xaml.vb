' Both status bar items have no logic of their own. Each static constructor sets the default style
' key to its own type, so theme styles keyed by ExpandableStatusIcon or StatusIcon replace the
' plain StatusBarItem look.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Public Class ExpandableStatusIcon
    Inherits StatusBarItem

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(ExpandableStatusIcon), New FrameworkPropertyMetadata(GetType(ExpandableStatusIcon)))
    End Sub
End Class

Public Class StatusIcon
    Inherits StatusBarItem

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(StatusIcon), New FrameworkPropertyMetadata(GetType(StatusIcon)))
    End Sub

End Class
